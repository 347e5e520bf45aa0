using System.ComponentModel;
using System.Text.Json.Serialization;
using ZalbeNor.data;

namespace ZalbeNor
{
    /*
     *  Everything is nullable, but some items will be _never_ null when calling certain methods.
     *  For example in 'LoginSession' the session will be initialized or an error reurned.
     *
     *  What you will get on errors is defined in the "LP_ErrorHandling-24.2.pdf".
     *
     *  Feel free to add/remove variables or data, it's "just" a wrapper.
     *  Go wild, but removed variables can break the sample client, even though it will tell what it needs.
     */
    
    #region messages

    /// <summary>
    /// <para>Messages, possibly returned by the gateway, are included in all other "data to see what is possible".</para>
    /// <para>Note: If the Gateway was not yet called after registration the Version variable is null.</para>
    /// </summary>
    public class JsonMessage
    {
        /// <summary>
        /// Null when the response carried no message block. Each derived response adds its own
        /// Result next to it.
        /// </summary>
        public JsonReturnMessage? ReturnMessage { get; set; }

        /// <summary>
        /// These errors can be returned by the gateway, but shouldn't since they are handled locally.
        /// </summary>
        public class JsonReturnMessage
        {
            /// <summary>
            /// Unsigned codes will fail deserialization if a negative number is received.
            /// </summary>
            public uint ReturnCode { get; set; }
            public string? ErrorText { get; set; }
            public uint InternalErrorCode { get; set; }
            public string? InternalErrorText { get; set; }
            public string? Version { get; set; }
        }
    }
    
    #endregion
    
    #region rest

    public class JsonStatus : JsonMessage
    {
        public JsonStatusResult? Result { get; set; }

        public class JsonStatusResult
        {
            // Ok or Failed
            public string? Status { get; set; }
        }
    }

    #endregion
    
    #region tickets
    
    public class JsonTicketInformation : JsonMessage
    {
        public JsonTicketInformationResult? Result { get; set; }

        public class JsonTicketInformationResult
        {
            public JsonCmContainerType[]? CmContainerTypes { get; set; }
            public JsonCmContainer[]? CmContainers { get; set; }
            public JsonTicket[]? Tickets { get; set; }
        }
    }

    /// <summary>
    /// Can also be placed in JsonMessage.
    /// </summary>
    public class JsonLpStatus : JsonMessage
    {
        public JsonLpStatusResult? Result { get; set; }

        public class JsonLpStatusResult
        {
            // Cloud service available or not
            public string? Status { get; set; }
        }
    }
    
    public class JsonUpdate : JsonMessage
    {
        public JsonUpdateResult? Result { get; set; }

        public class JsonUpdateResult
        {
            public string? Content { get; set; }
            /// <summary>
            /// Length and Md5 arrive with Content and are not verified against it by these models.
            /// </summary>
            public uint Length { get; set; }
            public string? Md5 { get; set; }
        }
    }
    
    #endregion
    
    #region license portal (lp)

    /// <summary>
    /// Can also be placed in JsonMessage.
    /// </summary>
    public class JsonLpLoginSession : JsonMessage
    {
        public JsonLpLoginSessionResult? Result { get; set; }

        public class JsonLpLoginSessionResult
        {
            public JsonLpSession? Session { get; set; }
            public string? ConfirmationCode { get; set; }
            public JsonLpUserStatus? Status { get; set; }
        }
    }
    
    /// <summary>
    /// The primary constructor takes no parameters, so this behaves like a default constructor for
    /// deserialization.
    /// </summary>
    public class JsonLpSession()
    {
        public long Id { get; set; }
        public string? Mail { get; set; }
        public string? Token { get; set; }
    }
    
    public class JsonLpPasswordResetToken : JsonMessage
    {
        public JsonPasswordResetTokenResult? Result { get; set; }

        public class JsonPasswordResetTokenResult
        {
            /// <summary>
            /// This is nullable, unlike JsonLpSession.Id, so a missing id stays distinguishable
            /// from 0.
            /// </summary>
            public long? Id { get; set; }
            public string? Token { get; set; }
        }
    }

    public class JsonLpPasswordRule : JsonMessage
    {
        public JsonLpPasswordRuleResult? Result { get; set; }

        public class JsonLpPasswordRuleResult
        {
            /// <summary>
            /// Each *Count pairs with the character set string before it. Minimum is a separate
            /// overall value.
            /// </summary>
            public int Minimum { get; set; }
            public string? Lower { get; set; }
            public int LowerCount { get; set; }
            public string? Upper { get; set; }
            public int UpperCount { get; set; }
            public string? Number { get; set; }
            public int NumberCount { get; set; }
            public string? Special { get; set; }
            public int SpecialCount { get; set; }
        }
    }

    public class JsonLpConfirmationCode : JsonMessage
    {
        public JsonLpConfirmationCodeResult? Result { get; set; }

        public class JsonLpConfirmationCodeResult
        {
            public string? ConfirmationCode { get; set; }
        }
    }

    #endregion
    
    #region license portal - users
    
    // shares 'Status' with Status method
    public class JsonLpUserInformation : JsonMessage
    {
        public JsonLpUser? Result { get; set; }
    }

    public class JsonLpUser
    {
        public string? CmCloudContainer { get; set; }
        public string? Created { get; set; }
        /// <summary>
        /// Flags is kept as the raw number and is not decoded here.
        /// </summary>
        public long Flags { get; set; }
        public JsonLpUserGroup[]? Groups { get; set; }
        public long Id { get; set; }
        public string? LastLogin { get; set; }
        public string? Mail { get; set; }
        public string? Name { get; set; }
        public string? Roles { get; set; }
        public string? Status { get; set; }
        public string? Updated { get; set; }
        public string? UserData { get; set; }
    }

    public class JsonLpUserGroup
    {
        public string? Created { get; set; }
        public string? Description { get; set; }
        public long GroupId { get; set; }
        public string? GroupRoles { get; set; }
        public string? Name { get; set; }
        public string? Updated { get; set; }
    }

    public class JsonLpUserList : JsonMessage
    {
        public JsonLpUserListResult? Result { get; set; }

        public class JsonLpUserListResult
        {
            public JsonLpUser[]? Users { get; set; }
        }
    }

    #endregion

    #region license portal - groups

    // shares 'Status' with JsonLpStatus
    public class JsonLpGroupInformation : JsonMessage
    {
        public JsonLpGroup? Result { get; set; }
    }

    public class JsonLpGroup
    {
        public string? Created { get; set; }
        public string? GroupData { get; set; }
        public string? Description { get; set; }
        public long Id { get; set; }
        public int Level { get; set; }
        public string? Name { get; set; }
        public string? Updated { get; set; }
    }

    public class JsonLpGroupList : JsonMessage
    {
        public JsonLpGroupListResult? Result { get; set; }

        public class JsonLpGroupListResult
        {
            public JsonLpGroup[]? Groups { get; set; }
        }
    }

    #endregion

    #region license portal - container
    
    public class JsonLpCloudContainerSerial : JsonMessage
    {
        public JsonLpCloudContainerSerialResult? Result { get; set; }

        public class JsonLpCloudContainerSerialResult
        {
            public string? CmSerial { get; set; }
        }
    }

    public class JsonLpContent : JsonMessage
    {
        public JsonLpContentResult? Result { get; set; }

        public class JsonLpContentResult
        {
            public string? Content { get; set; }
            public uint Length { get; set; }
            public string? Md5 { get; set; }
        }
    }

    public class JsonLpCloudContainerInformation : JsonMessage
    {
        public JsonLpCloudContainerInformationResult? Result { get; set; }

        public class JsonLpCloudContainerInformationResult
        {
            public string? CmSerial { get; set; }
            public string? Type { get; set; }
            public uint Seats { get; set; }
        }
    }
    
    #endregion
    
    #region license portal - tickets

    public class JsonLpTicketList : JsonMessage
    {
        public JsonLpTicketListResult? Result { get; set; }

        public class JsonLpTicketListResult
        {
            // has 'data' containing 'licenses'
            public JsonLpTicket[]? Tickets { get; set; }
            /// <summary>
            /// Count is deserialized separately and is not checked against the length of Tickets.
            /// </summary>
            public uint Count { get; set; }
        }
    }
    
    #endregion
    
    
    #region licenses / tickets
    
    /// <summary>
    /// <para>Not all data returned from the response.</para>
    /// <para>Add variables as you need / want.</para>
    /// </summary>
    public class JsonTicket
    {
        public string? Id { get; set; }
        public JsonLicense[]? Licenses { get; set; }
        public bool TempBlocked { get; set; }
    }

    /// <summary>
    /// <para>Add here what you need.</para>
    /// </summary>
    public class JsonLicense
    {
        public uint Id { get; set; }
        public string? Name { get; set; }
        public string? ItemId { get; set; }
        public uint ActionMask { get; set; }
        #region ActionMask -> get what you can do
        /// <summary>
        /// These are computed from ActionMask and have only a getter, so System.Text.Json writes
        /// them but never reads them back.
        /// </summary>
        public bool ActionActivate => IsActionPossible(Action.Activate);
        public bool ActionDeactivate => IsActionPossible(Action.Deactivate);
        public bool ActionReactivate => IsActionPossible(Action.Reactivate);
        public bool ActionConfirm => IsActionPossible(Action.Confirm);
        public bool ActionSplitLicenses => IsActionPossible(Action.SplitLicenses);
        public bool ActionSplitUnits => IsActionPossible(Action.SplitUnits);
        public bool ActionAutoUpdate => IsActionPossible(Action.AutoUpdate);
        public bool ActionWithdraw => IsActionPossible(Action.Withdraw);
        public bool ActionToBeReplaced => IsActionPossible(Action.ToBeReplaced);
        public bool ActionReplace => IsActionPossible(Action.Replace);
        public bool ActionRequirementNeeded => IsActionPossible(Action.RequirementNeeded);
        public bool ActionRenew => IsActionPossible(Action.Renew);

        private bool IsActionPossible(Action action)
        {
            // An action counts as possible only when all of its bits are set in ActionMask. Each
            // value is a single bit, so this is a plain bit test.
            return (ActionMask & (uint)action) == (uint)action;
        }
        /// <summary>
        /// The bit positions must match the mask sent by the portal. Reordering or renumbering
        /// changes what every Action* property reports.
        /// </summary>
        public enum Action: int
        {
            Activate = 1 << 0,
            Deactivate = 1 << 1,
            Reactivate = 1 << 2,
            Confirm = 1 << 3,
            SplitLicenses = 1 << 4,
            SplitUnits = 1 << 5,
            AutoUpdate = 1 << 6,
            Withdraw = 1 << 7,
            ToBeReplaced = 1 << 8,
            Replace = 1 << 9,
            RequirementNeeded = 1 << 10,
            Renew = 1 << 11,
        };
        #endregion
        ///<summary>
        /// <para>Required for confirmation or if firmcode supports cloud container licensing.</para>
        /// <para>Will be "otherfirm" (6?6???, e.g.: 6005??) when licensor want's to create a license
        /// for a CmDongle or CmActLicense which is _not_ created by "his" firmcode.</para>
        /// </summary>
        public uint[]? CmContainerTypeIds { get; set; }
        /// <summary>
        /// "OrderId in Format "Serialnumber-MaskExtended-Number"" <- from protocol.
        /// <para>In latest documentation it is "boxMask-serialNumber-extendedSerial".</para>
        /// </summary>
        public string? CmContainer { get; set; }
        /// <summary>
        /// Nullable, so an absent activation date stays null instead of 0.
        /// </summary>
        public uint? ActivationDate { get; set; }
        public uint? ReplacedLicenseId { get; set; }
        public string? ItemComment { get; set; }
        public JsonComponent[]? Components { get; set; }
        }
    #endregion
    
    #region container
    
    /// <summary>
    /// <para>If 'CmSerial' is not empty the container is already created/imported.</para>
    /// <para>Lazy version of 'JsonCmContainerType' which can be included in 'JsonCmContainer' and as such is not
    /// needed seperately given in all responses.</para>
    /// <para>Please don't change "CmActId" to "64"&lt;uppercase&gt; since it is always only one byte,
    /// even if it is shown in that way in CodeMeter Control Center.</para>
    /// </summary>
    public class JsonCmContainerType
    {
        /// <summary>
        /// The property name differs from the JSON field name, so the attribute maps it.
        /// </summary>
        [JsonPropertyName("type")]
        public uint Id { get; set; } // In the response this is called 'type'
        public uint FirmCode { get; set; }
        /// <summary>
        /// This is kept as a string because the type checks compare exact four-character text such
        /// as "1000" and "2zzz".
        /// </summary>
        public string? CmActId { get; set; }
        public string? Name { get; set; }
        public enum CmContainerType
        {
            CmDongle, // CmActLicense with CmActId 1000
            CmActLicense, // CmActLicense
            CmCloudContainer, // CmCloudContainer
            CmCloudLiteContainer, // Exists before 6000019
            CustomLicensing, // FirmCode 6000019, CmActId 2yyy
        }
        /// <summary>
        /// Throws an exception if the container type can't be determined.
        /// </summary>
        /// <returns></returns>
        public CmContainerType GetCmContainerType()
        {
            // The firm code check runs before the CmActId check. CmActId is then dereferenced with
            // "!", so a null value throws NullReferenceException, not the message below.
            if (FirmCode < 6000000)
                throw new Exception("This sample does not support CmDongle and CmActLicense Firm Codes.");
            if (CmActId!.Length != 4)
                throw new Exception("cmactid does not have 4 digits.");
            // https://learn.microsoft.com/en-us/dotnet/api/system.string.equals?view=netcore-3.1#system-string-equals(system-string-system-stringcomparison)
            if (CmActId.Equals("1000"))
                return CmContainerType.CmDongle;
            // Equality is checked before the StartsWith tests below. Without that order, "2zzz"
            // and "2yyy" would be classified as CmActLicense.
            if (CmActId.Equals("2zzz", StringComparison.CurrentCultureIgnoreCase))
                return CmContainerType.CmCloudLiteContainer;
            if (CmActId.Equals("2yyy", StringComparison.CurrentCultureIgnoreCase))
                return CmContainerType.CustomLicensing;
            // Any other four-character id starting with "2" counts as CmActLicense, and any
            // starting with "3" counts as CmCloudContainer. Other leading characters throw.
            if (CmActId.StartsWith("2"))
                return CmContainerType.CmActLicense;
            if (CmActId.StartsWith("3"))
                return CmContainerType.CmCloudContainer;
            throw new Exception("Unknown CmContainerType.");
        }

        /// <summary>
        /// Both helpers inherit the exceptions of GetCmContainerType, so they throw rather than
        /// return false for unsupported types.
        /// </summary>
        public bool IsDongle() => GetCmContainerType() == CmContainerType.CmDongle;
        public bool IsCloud() => GetCmContainerType() == CmContainerType.CmCloudContainer;
    }
    
    /// <summary>
    /// <para>'CmSerial' is created from Mask and Serial, the extended serial is ignored.</para>
    /// </summary>
    public class JsonCmContainer
    {
        /// <summary>
        /// Holds only the "mask-serial" text, so it can be passed straight to the CodeMeterWrapper
        /// serial methods.
        /// </summary>
        public string? CmSerial { get; set; }
        public uint FirmCode { get; set; }
        public string? CmActId { get; set; }
        public string? HostName { get; set; }
        public string? HostId { get; set; }
        /// <summary>
        /// This is a bool, so a missing field deserializes as false.
        /// </summary>
        public bool Restorable { get; set; }

        /// <summary>
        /// Unlike JsonCmContainerType, these checks skip the firm code and length checks. They
        /// throw only when CmActId is null.
        /// </summary>
        public bool IsDongle() => CmActId!.Equals("1000");
        public bool IsCloud() => CmActId!.StartsWith("3");
    }
    #endregion
}
