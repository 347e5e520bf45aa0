/*
 * Turns each public call into one synchronous form POST to a script named relative to the server
 * URL, and maps the JSON reply to a JsonReturnType code plus a typed out object. Each method
 * builds a fresh list of form fields. Portal methods first append the session fields through
 * AddSessionToParameters. CreateAndParseRequest then appends lang, modus and requiredversion and
 * hands the list to DoHttpRequest. DoHttpRequest posts it, reads ReturnMessage.ReturnCode from the
 * reply and picks the result code, and the same reply text is parsed again into the caller's type.
 * The license update family all goes through DoLicenseUpdate, and its methods differ only in the
 * lcaction value and which fields are sent empty. Language, RequiredVersion and Comment are
 * instance state, read when each request is built.
 */
using System.Net;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.Json.Serialization.Metadata;
using ZalbeNor.converter;
using ZalbeNor.data;

namespace ZalbeNor
{
    /// <summary>
    /// Holds one server URL and a few mutable settings, with one method per service script. Every
    /// call creates and disposes its own HttpClient, so nothing about the connection is kept
    /// between calls; only the settings fields carry over.
    /// </summary>
    public class GatewayCall
    {
        /// <summary>
        /// Base address that every script name is resolved against. It is not parsed until a
        /// request is sent, so a malformed or null URL shows up as an error result from a call, not
        /// as a constructor exception.
        /// </summary>
        private readonly string _urlServer;
        /// <summary>
        /// Script names are relative paths joined to _urlServer by URI resolution. A leading slash
        /// would drop any path the base URL has, so none of these names starts with one.
        /// </summary>
        private readonly string _urlConfirmLicenseUpdate = "doConfirmLicenseUpdate2.php";
        private readonly string _urlGetAutoUpdateInformation = "doGetAutoUpdateInformation2.php";
        private readonly string _urlGetLicenseInformationFile = "doGetLicenseInformationFile2.php";
        private readonly string _urlGetLicenseUpdateAgain = "doGetLicenseUpdateAgain2.php";
        private readonly string _urlGetTicketInformation = "doGetTicketInformation2.php";
        private readonly string _urlLicenseUpdate = "doLicenseUpdate2.php";
        /// <summary>
        /// Portal user and ticket scripts. They are posted with the same trailing lang, modus and
        /// requiredversion fields as the license scripts, and most of them also get the session
        /// fields.
        /// </summary>
        private readonly string _urlLpAssignTicketToUser = "doLpAssignTicketToUser.php";
        private readonly string _urlLpChangeUserData = "doLpChangeUserData.php";
        private readonly string _urlLpChangeUserPassword = "doLpChangeUserPassword.php";
        private readonly string _urlLpChangeUserRoles = "doLpChangeUserRoles.php";
        private readonly string _urlLpConfirmUserRegistration = "doLpConfirmUserRegistration.php";
        private readonly string _urlLpCreateNewConfirmationCode = "doLpCreateNewConfirmationCode.php";
        private readonly string _urlLpCreateUser = "doLpCreateUser.php";
        private readonly string _urlLpDeleteUser = "doLpDeleteUser.php";
        private readonly string _urlLpGetPasswordRule = "doLpGetPasswordRule.php";
        private readonly string _urlLpGetTickets = "doLpGetTickets.php";
        private readonly string _urlLpGetUserInformation = "doLpGetUserInformation.php";
        private readonly string _urlLpGetUserInformationForMail = "doLpGetUserInformationForMail.php";
        private readonly string _urlLpGetUsers = "doLpGetUsers.php";
        private readonly string _urlLpGetUserTickets = "doLpGetUserTickets.php";
        private readonly string _urlLpLogin = "doLpLogin.php";
        private readonly string _urlLpLogout = "doLpLogout.php";
        private readonly string _urlLpRegisterUser = "doLpRegisterUser.php";
        private readonly string _urlLpRemoveTicketFromUser = "doLpRemoveTicketFromUser.php";
        private readonly string _urlLpRequestUserPasswordReset = "doLpRequestUserPasswordReset.php";
        private readonly string _urlLpResetUserPassword = "doLpResetUserPassword.php";
        private readonly string _urlLpChangeUserCloudContainer = "doLpChangeUserCloudContainer.php";
        private readonly string _urlLpDeleteUserCloudContainerCredential = "doLpDeleteUserCloudContainerCredential.php";
        private readonly string _urlLpGetUserCloudContainerContext = "doLpGetUserCloudContainerContext.php";
        private readonly string _urlLpGetUserCloudContainerCredential = "doLpGetUserCloudContainerCredential.php";
        private readonly string _urlLpGetUserCloudContainerInformation = "doLpGetUserCloudContainerInformation.php";
        private readonly string _urlLpGetUserCloudContainerSerial = "doLpGetUserCloudContainerSerial.php";
        private readonly string _urlLpImportUserCloudContainer = "doLpImportUserCloudContainer.php";
        private readonly string _urlLpResetUserCloudContainerCredential = "doLpResetUserCloudContainerCredential.php";
        private readonly string _urlLpSetUserCloudContainerUpdate = "doLpSetUserCloudContainerUpdate.php";

        /// <summary>
        /// Group-level scripts. They take a groupid field in the places where the user scripts take
        /// userid.
        /// </summary>
        private readonly string _urlLpAssignTicketToGroup = "doLpAssignTicketToGroup.php";
        private readonly string _urlLpChangeGroup = "doLpChangeGroup.php";
        private readonly string _urlLpChangeGroupData = "doLpChangeGroupData.php";
        private readonly string _urlLpChangeGroupUserRoles = "doLpChangeGroupUserRoles.php";
        private readonly string _urlLpCreateGroup = "doLpCreateGroup.php";
        private readonly string _urlLpCreateGroupUser = "doLpCreateGroupUser.php";
        private readonly string _urlLpCreateTechnicalUser = "doLpCreateTechnicalUser.php";
        private readonly string _urlLpDeleteGroup = "doLpDeleteGroup.php";
        private readonly string _urlLpGetGroupInformation = "doLpGetGroupInformation.php";
        private readonly string _urlLpGetGroupGroups = "doLpGetGroupGroups.php";
        private readonly string _urlLpGetGroups = "doLpGetGroups.php";
        private readonly string _urlLpGetGroupTickets = "doLpGetGroupTickets.php";
        private readonly string _urlLpGetGroupUsers = "doLpGetGroupUsers.php";
        private readonly string _urlLpRemoveTicketFromGroup = "doLpRemoveTicketFromGroup.php";
        private readonly string _urlLpGetUserGroups = "doLpGetUserGroups.php";

        /// <summary>
        /// Group cloud container scripts. They match the user cloud container scripts field for
        /// field, with groupid in place of userid.
        /// </summary>
        private readonly string _urlLpChangeGroupCloudContainer = "doLpChangeGroupCloudContainer.php";
        private readonly string _urlLpDeleteGroupCloudContainerCredential = "doLpDeleteGroupCloudContainerCredential.php";
        private readonly string _urlLpGetGroupCloudContainerContext = "doLpGetGroupCloudContainerContext.php";
        private readonly string _urlLpGetGroupCloudContainerCredential = "doLpGetGroupCloudContainerCredential.php";
        private readonly string _urlLpGetGroupCloudContainerInformation = "doLpGetGroupCloudContainerInformation.php";
        private readonly string _urlLpGetGroupCloudContainerSerial = "doLpGetGroupCloudContainerSerial.php";
        private readonly string _urlLpImportGroupCloudContainer = "doLpImportGroupCloudContainer.php";
        private readonly string _urlLpResetGroupCloudContainerCredential = "doLpResetGroupCloudContainerCredential.php";
        private readonly string _urlLpSetGroupCloudContainerUpdate = "doLpSetGroupCloudContainerUpdate.php";

        /// <summary>
        /// Built once and used for both parses of every reply: the ReturnMessage probe and the
        /// typed object. Both parses therefore accept the same relaxed JSON.
        /// </summary>
        private readonly JsonSerializerOptions _jsonSerializerOptions;

        /// <summary>
        /// _lang and _requiredVersion go out with every request as lang and requiredversion.
        /// _comment is sent only by DoLicenseUpdate, as the comment field.
        /// </summary>
        private string _lang;
        private string _comment;
        private string _requiredVersion;

        /// <summary>
        /// Stores the URL without checking it and sets the defaults: language en, an empty comment,
        /// and the required version text that every request carries until RequiredVersion is
        /// changed.
        /// </summary>
        public GatewayCall(string urlServer)
        {
            _urlServer = urlServer;
            _lang = "en";
            _comment = "";
            _requiredVersion = "2405";

            // JsonStringEnumConverter lets enum members be read from their names. Case-insensitive
            // matching lets reply keys fill properties whatever their casing.
            // AllowReadingFromString lets a quoted number such as "42" fill a numeric property.
            // Trailing commas in objects and arrays are tolerated.
            _jsonSerializerOptions = new JsonSerializerOptions
            {
                Converters =
                {
                    new UInt32Converter(),
                    new JsonStringEnumConverter()
                },
                AllowTrailingCommas = true,
                PropertyNameCaseInsensitive = true,
                NumberHandling = JsonNumberHandling.AllowReadingFromString,
            };
        }

        /// <summary>
        /// Read-only, so talking to another server needs a new instance.
        /// </summary>
        public string URL => _urlServer;

        /// <summary>
        /// Sent as the comment field of the get, reactivate, deactivate, autoupdate,
        /// containerrestore and renew actions. The value at call time is used, and all other calls
        /// ignore it.
        /// </summary>
        public string Comment
        {
            get { return _comment; }
            set { _comment = value; }
        }

        /// <summary>
        /// Sent as lang with every request, unchecked, so an unsupported code reaches the server as
        /// given.
        /// </summary>
        public string Language
        {
            get { return _lang; }
            set { _lang = value; }
        }

        /// <summary>
        /// Replaces the constructor default for all later calls on this instance, because
        /// CreateAndParseRequest reads the field each time.
        /// </summary>
        public string RequiredVersion
        {
            get { return _requiredVersion; }
            set { _requiredVersion = value; }
        }

        /// <summary>
        /// Shorthand that sends listcomponents=false.
        /// </summary>
        public JsonReturnType GetTicketInformation(string ticket, out JsonTicketInformation ticketInformation)
        {
            return GetTicketInformation(ticket, false, out ticketInformation);
        }

        /// <summary>
        /// The flag goes out as the literal text true or false. The typed object is filled even
        /// when the reply carries a nonzero return code. It stays at its default only when the HTTP
        /// step fails or the reply can't be parsed.
        /// </summary>
        public JsonReturnType GetTicketInformation(string ticket, bool withComponents, out JsonTicketInformation ticketInformation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("id", ticket),
                    new KeyValuePair<string, string>("listcomponents", withComponents ? "true" : "false")
                };
            return CreateAndParseRequest(_urlGetTicketInformation, parameters, out ticketInformation);
        }

        /// <summary>
        /// Sends only the container serial, as cmserial, with no ticket or session. The reply is
        /// read into the same JsonTicketInformation type that GetTicketInformation fills.
        /// </summary>
        public JsonReturnType GetAutoupdateInformation(string containerSerial, out JsonTicketInformation autoupdateInformation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("cmserial", containerSerial)
            };
            return CreateAndParseRequest(_urlGetAutoUpdateInformation, parameters, out autoupdateInformation);
        }

        /// <summary>
        /// Plain activation: forwards with no extra form fields.
        /// </summary>
        public JsonReturnType DoActivation(string ticket, uint firmCode, string context, string licensesIds, string cmActId, out JsonUpdate getLicenses)
        {
            return DoActivation(ticket, firmCode, context, licensesIds, cmActId, null, out getLicenses);
        }

        /// <summary>
        /// Activation is the get action of DoLicenseUpdate. cmserial and oldcmactserial go out as
        /// empty fields, and any additional parameters are appended after the fixed ones.
        /// </summary>
        public JsonReturnType DoActivation(string ticket, uint firmCode, string context, string licensesIds, string cmActId, List<UrlParameter>? additionalParameter, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate(ticket, firmCode, context, licensesIds, cmActId, "", "", additionalParameter, "get", out getLicenses);
        }

        /// <summary>
        /// Same fields as activation but with lcaction reactivate. This method takes no additional
        /// parameters.
        /// </summary>
        public JsonReturnType DoReactivation(string ticket, uint firmCode, string context, string licensesIds, string cmActId, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate(ticket, firmCode, context, licensesIds, cmActId, "", "", null, "reactivate", out getLicenses);
        }

        /// <summary>
        /// Deactivation sends the container serial as cmserial, next to the ticket and license ids.
        /// Renew is the only other action here that fills cmserial.
        /// </summary>
        public JsonReturnType DoDeactivation(string ticket, uint firmCode, string context, string licensesIds, string cmActId, string serial, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate(ticket, firmCode, context, licensesIds, cmActId, serial, "", null, "deactivate", out getLicenses);
        }

        /// <summary>
        /// No ticket is involved: id, ticketlicenseids, cmserial and oldcmactserial are all sent as
        /// empty strings. Only firmcode, context, cmactid and the comment carry data.
        /// </summary>
        public JsonReturnType DoAutoUpdate(uint firmCode, string context, string cmActId, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate("", firmCode, context, "", cmActId, "", "", null, "autoupdate", out getLicenses);
        }

        /// <summary>
        /// Restore identifies the container by its old serial, sent as oldcmactserial.
        /// ticketlicenseids, cmserial and cmactid go out empty.
        /// </summary>
        public JsonReturnType DoContainerRestore(string ticket, uint firmCode, string context, string oldCmActSerial, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate(ticket, firmCode, context, "", "", "", oldCmActSerial, null, "containerrestore", out getLicenses);
        }

        /// <summary>
        /// Takes the same fields as deactivation and differs from it only in the lcaction value
        /// renew.
        /// </summary>
        public JsonReturnType DoRenew(string ticket, uint firmCode, string context, string licensesIds, string cmActId, string serial, out JsonUpdate getLicenses)
        {
            return DoLicenseUpdate(ticket, firmCode, context, licensesIds, cmActId, serial, "", null, "renew", out getLicenses);
        }

        /// <summary>
        /// Uses its own script rather than a DoLicenseUpdate action, so no comment field is sent.
        /// The argument order is context, ticket, serial, unlike the update methods, where the
        /// ticket comes first.
        /// </summary>
        public JsonReturnType ConfirmLicenseUpdate(string context, string ticket, string serial, out JsonStatus confirmation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("id", ticket),
                    new KeyValuePair<string, string>("cmserial", serial),
                    new KeyValuePair<string, string>("context", context),
                };
            return CreateAndParseRequest(_urlConfirmLicenseUpdate, parameters, out confirmation);
        }

        /// <summary>
        /// firmCode goes out as decimal digits: 6000010 becomes the text 6000010. cmActId is passed
        /// through unchanged.
        /// </summary>
        public JsonReturnType GetLicenseInformationFile(uint firmCode, string cmActId, out JsonUpdate update)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("firmcode", Convert.ToString(firmCode)),
                    new KeyValuePair<string, string>("cmactid", cmActId),
                };
            return CreateAndParseRequest(_urlGetLicenseInformationFile, parameters, out update);
        }

        /// <summary>
        /// Identifies the earlier update by ticket and container serial only. No firm code, context
        /// or comment is sent.
        /// </summary>
        public JsonReturnType DoLicenseUpdateAgain(string ticket, string serial, out JsonUpdate update)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("id", ticket),
                    new KeyValuePair<string, string>("cmserial", serial)
                };
            return CreateAndParseRequest(_urlGetLicenseUpdateAgain, parameters, out update);
        }

        /// <summary>
        /// Shorthand that sends userid 0, groupid 0 and force=false.
        /// </summary>
        public JsonReturnType LpAssignTicketToUser(JsonLpSession session, string ticketIdentification, string ticketData, out JsonLpStatus status)
        {
            return LpAssignTicketToUser(session, 0, 0, ticketIdentification, ticketData, false, out status);
        }

        /// <summary>
        /// The form body is built in three stages: these call fields, then the session triple from
        /// AddSessionToParameters, then the shared fields from CreateAndParseRequest. The order of
        /// the body follows that sequence.
        /// </summary>
        public JsonReturnType LpAssignTicketToUser(JsonLpSession session, long userId, long groupId, string ticketIdentification, string ticketData, bool force, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("ticket", ticketIdentification),
                    new KeyValuePair<string, string>("ticketdata", ticketData),
                    new KeyValuePair<string, string>("force", force ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpAssignTicketToUser, parameters, out status);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpChangeUserData(JsonLpSession session, string userData, out JsonLpStatus status)
        {
            return LpChangeUserData(session, 0, userData, out status);
        }

        /// <summary>
        /// userData is passed through as the userdata text unchanged. Nothing here serializes or
        /// checks it.
        /// </summary>
        public JsonReturnType LpChangeUserData(JsonLpSession session, long userId, string userData, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("userdata", userData),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeUserData, parameters, out status);
        }

        /// <summary>
        /// The current and the new password travel in the same form body as the session. Unlike
        /// most user calls, there is no userid field here.
        /// </summary>
        public JsonReturnType LpChangeUserPassword(JsonLpSession session, string password, string newPassword, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("password", password),
                    new KeyValuePair<string, string>("newpassword", newPassword),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeUserPassword, parameters, out status);
        }

        /// <summary>
        /// There is no shorthand overload, so the user id is always given explicitly. The roles
        /// text is passed through as given.
        /// </summary>
        public JsonReturnType LpChangeUserRoles(JsonLpSession session, long userId, string userRoles, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("userroles", userRoles),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeUserRoles, parameters, out status);
        }

        /// <summary>
        /// Works without a session: mail and code are the only call-specific fields.
        /// </summary>
        public JsonReturnType LpConfirmUserRegistration(string mail, string confirmationCode, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("code", confirmationCode),
                };
            return CreateAndParseRequest(_urlLpConfirmUserRegistration, parameters, out status);
        }

        /// <summary>
        /// Works without a session. The reply is parsed into JsonLpConfirmationCode.
        /// </summary>
        public JsonReturnType LpCreateNewConfirmationCode(string mail, out JsonLpConfirmationCode confirmationCode)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                };
            return CreateAndParseRequest(_urlLpCreateNewConfirmationCode, parameters, out confirmationCode);
        }

        /// <summary>
        /// sendmail carries the flag as true or false. The reply is parsed as
        /// JsonLpPasswordResetToken.
        /// </summary>
        public JsonReturnType LpCreateUser(JsonLpSession session, string mail, string userRoles, string userData, bool sendMail, out JsonLpPasswordResetToken resetToken)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("userroles", userRoles),
                    new KeyValuePair<string, string>("userdata", userData),
                    new KeyValuePair<string, string>("sendmail", sendMail ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpCreateUser, parameters, out resetToken);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpDeleteUser(JsonLpSession session, out JsonLpStatus status)
        {
            return LpDeleteUser(session, 0, out status);
        }

        public JsonReturnType LpDeleteUser(JsonLpSession session, long userId, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpDeleteUser, parameters, out status);
        }

        /// <summary>
        /// The list starts empty, so the form holds only lang, modus and requiredversion, and no
        /// session is sent.
        /// </summary>
        public JsonReturnType LpGetPasswordRule(out JsonLpPasswordRule passwordRule)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                };
            return CreateAndParseRequest(_urlLpGetPasswordRule, parameters, out passwordRule);
        }

        /// <summary>
        /// limit and offset go out as decimal text. One call fetches one page and nothing here
        /// loops, so callers advance offset themselves, for example limit 50 with offsets 0, 50 and
        /// 100.
        /// </summary>
        public JsonReturnType LpGetTickets(JsonLpSession session, int limit, long offset, out JsonLpTicketList ticketList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetTickets, parameters, out ticketList);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpGetUserInformation(JsonLpSession session, out JsonLpUserInformation userInformation)
        {
            return LpGetUserInformation(session, 0, out userInformation);
        }

        public JsonReturnType LpGetUserInformation(JsonLpSession session, long userId, out JsonLpUserInformation userInformation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserInformation, parameters, out userInformation);
        }

        /// <summary>
        /// Looks the user up by mail address instead of id, still under a session.
        /// </summary>
        public JsonReturnType LpGetUserInformationForMail(JsonLpSession session, string mail, out JsonLpUserInformation userInformation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserInformationForMail, parameters, out userInformation);
        }

        /// <summary>
        /// Same paging fields as LpGetTickets, sent in the same order.
        /// </summary>
        public JsonReturnType LpGetUsers(JsonLpSession session, int limit, long offset, out JsonLpUserList userList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUsers, parameters, out userList);
        }

        /// <summary>
        /// Here limit is a long. The shorthand below takes an int and widens it when forwarding.
        /// </summary>
        public JsonReturnType LpGetUserTickets(JsonLpSession session, long userId, long limit, long offset, out JsonLpTicketList ticketList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserTickets, parameters, out ticketList);
        }

        /// <summary>
        /// Forwards with userid 0; the int limit converts to long implicitly.
        /// </summary>
        public JsonReturnType LpGetUserTickets(JsonLpSession session, int limit, long offset, out JsonLpTicketList ticketList)
        {
            return LpGetUserTickets(session, 0, limit, offset, out ticketList);
        }

        /// <summary>
        /// Sends the fixed loginaction value user along with the credentials. No session exists
        /// yet, so none is appended. The reply is read as JsonLpLoginSession.
        /// </summary>
        public JsonReturnType LpLogin(string mail, string password, out JsonLpLoginSession loginSession)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("loginaction", "user"),
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("password", password),
                };
            return CreateAndParseRequest(_urlLpLogin, parameters, out loginSession);
        }

        /// <summary>
        /// Only the session triple and the shared fields are sent.
        /// </summary>
        public JsonReturnType LpLogout(JsonLpSession session, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpLogout, parameters, out status);
        }

        /// <summary>
        /// Sends mail, password, user data and a ticket identification in one form without a
        /// session. The reply is the same login session type that LpLogin returns.
        /// </summary>
        public JsonReturnType LpRegisterUser(string mail, string password, string userData, string ticketIdentification, out JsonLpLoginSession loginSession)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("password", password),
                    new KeyValuePair<string, string>("userdata", userData),
                    new KeyValuePair<string, string>("ticket", ticketIdentification),
                };
            return CreateAndParseRequest(_urlLpRegisterUser, parameters, out loginSession);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpRemoveTicketFromUser(JsonLpSession session, string ticketIdentification, out JsonLpStatus status)
        {
            return LpRemoveTicketFromUser(session, 0, ticketIdentification, out status);
        }

        /// <summary>
        /// Sends userid and ticket, then the session.
        /// </summary>
        public JsonReturnType LpRemoveTicketFromUser(JsonLpSession session, long userId, string ticketIdentification, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("ticket", ticketIdentification),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpRemoveTicketFromUser, parameters, out status);
        }

        /// <summary>
        /// Works without a session and is keyed only by mail address. The reply is read as a reset
        /// token.
        /// </summary>
        public JsonReturnType LpRequestUserPasswordReset(string mail, out JsonLpPasswordResetToken resetToken)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                };
            return CreateAndParseRequest(_urlLpRequestUserPasswordReset, parameters, out resetToken);
        }

        /// <summary>
        /// Sends mail, token and new password without a session. The reply is parsed as a login
        /// session, like LpLogin.
        /// </summary>
        public JsonReturnType LpResetUserPassword(string mail, string token, string newPassword, out JsonLpLoginSession loginSession)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("token", token),
                    new KeyValuePair<string, string>("newpassword", newPassword),
                };
            return CreateAndParseRequest(_urlLpResetUserPassword, parameters, out loginSession);
        }

        /// <summary>
        /// containerName goes out as cmcontainername and seats as cmcontainerseats, converted to
        /// decimal text.
        /// </summary>
        public JsonReturnType LpChangeUserCloudContainer(JsonLpSession session, long userId, string containerName, int seats, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("cmcontainername", containerName),
                    new KeyValuePair<string, string>("cmcontainerseats", Convert.ToString(seats))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeUserCloudContainer, parameters, out status);
        }

        /// <summary>
        /// Forwards with userid 0 and seats 0.
        /// </summary>
        public JsonReturnType LpChangeUserCloudContainer(JsonLpSession session, string containerName, out JsonLpStatus status)
        {
            return LpChangeUserCloudContainer(session, 0, containerName, 0, out status);
        }

        /// <summary>
        /// deleteFromCloud travels as deletefromcloud=true or false.
        /// </summary>
        public JsonReturnType LpDeleteUserCloudContainerCredential(JsonLpSession session, long userId, bool deleteFromCloud, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("deletefromcloud", deleteFromCloud ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpDeleteUserCloudContainerCredential, parameters, out status);
        }

        /// <summary>
        /// The shorthand sends userid 0 and deletefromcloud=true. The false value can only be sent
        /// through the full overload.
        /// </summary>
        public JsonReturnType LpDeleteUserCloudContainerCredential(JsonLpSession session, out JsonLpStatus status)
        {
            return LpDeleteUserCloudContainerCredential(session, 0, true, out status);
        }

        /// <summary>
        /// Sends only userid and the session. The reply is parsed into JsonLpContent.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerContext(JsonLpSession session, long userId, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserCloudContainerContext, parameters, out content);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerContext(JsonLpSession session, out JsonLpContent content)
        {
            return LpGetUserCloudContainerContext(session, 0, out content);
        }

        /// <summary>
        /// Sends userid, cmactid, cmcontainername and cmcontainerseats in that order, then the
        /// session.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerCredential(JsonLpSession session, long userId, string cmActId, string containerName, int seats, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("cmactid", cmActId),
                    new KeyValuePair<string, string>("cmcontainername", containerName),
                    new KeyValuePair<string, string>("cmcontainerseats", Convert.ToString(seats))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserCloudContainerCredential, parameters, out content);
        }

        /// <summary>
        /// Forwards with userid 0 and seats 0.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerCredential(JsonLpSession session, string cmActId, string containerName, out JsonLpContent content)
        {
            return LpGetUserCloudContainerCredential(session, 0, cmActId, containerName, 0, out content);
        }

        /// <summary>
        /// The reply is parsed into JsonLpCloudContainerInformation.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerInformation(JsonLpSession session, long userId, out JsonLpCloudContainerInformation information)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserCloudContainerInformation, parameters, out information);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerInformation(JsonLpSession session, out JsonLpCloudContainerInformation information)
        {
            return LpGetUserCloudContainerInformation(session, 0, out information);
        }

        /// <summary>
        /// The reply is parsed into JsonLpCloudContainerSerial.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerSerial(JsonLpSession session, long userId, out JsonLpCloudContainerSerial serial)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserCloudContainerSerial, parameters, out serial);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpGetUserCloudContainerSerial(JsonLpSession session, out JsonLpCloudContainerSerial serial)
        {
            return LpGetUserCloudContainerSerial(session, 0, out serial);
        }

        /// <summary>
        /// seriallong is sent unchanged as the cmseriallong field. There is no shorthand overload
        /// for this call.
        /// </summary>
        public JsonReturnType LpImportUserCloudContainer(JsonLpSession session, long userId, string seriallong, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("cmseriallong", seriallong)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpImportUserCloudContainer, parameters, out content);
        }

        /// <summary>
        /// Sends only userid and the session.
        /// </summary>
        public JsonReturnType LpResetUserCloudContainerCredential(JsonLpSession session, long userId, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpResetUserCloudContainerCredential, parameters, out status);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpResetUserCloudContainerCredential(JsonLpSession session, out JsonLpStatus status)
        {
            return LpResetUserCloudContainerCredential(session, 0, out status);
        }

        /// <summary>
        /// The update text is passed through unchanged as the update field.
        /// </summary>
        public JsonReturnType LpSetUserCloudContainerUpdate(JsonLpSession session, long userId, string update, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("update", update)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpSetUserCloudContainerUpdate, parameters, out status);
        }

        /// <summary>
        /// Forwards with userid 0.
        /// </summary>
        public JsonReturnType LpSetUserCloudContainerUpdate(JsonLpSession session, string update, out JsonLpStatus status)
        {
            return LpSetUserCloudContainerUpdate(session, 0, update, out status);
        }

        /// <summary>
        /// Adds adminonly, which the user variant lacks. Both flags go out as true or false.
        /// </summary>
        public JsonReturnType LpAssignTicketToGroup(JsonLpSession session, long groupId, string ticketIdentification, string ticketData, bool adminOnly, bool force, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("ticket", ticketIdentification),
                    new KeyValuePair<string, string>("ticketdata", ticketData),
                    new KeyValuePair<string, string>("adminonly", adminOnly ? "true" : "false"),
                    new KeyValuePair<string, string>("force", force ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpAssignTicketToGroup, parameters, out status);
        }

        /// <summary>
        /// Name and description are always both sent, so an empty string sends an empty value
        /// rather than leaving the field out.
        /// </summary>
        public JsonReturnType LpChangeGroup(JsonLpSession session, long groupId, string name, string description, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("name", name),
                    new KeyValuePair<string, string>("description", description),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeGroup, parameters, out status);
        }

        /// <summary>
        /// groupData is passed through unchanged as groupdata.
        /// </summary>
        public JsonReturnType LpChangeGroupData(JsonLpSession session, long groupId, string groupData, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("groupdata", groupData),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeGroupData, parameters, out status);
        }

        /// <summary>
        /// Sends groupid, userid and grouproles. The roles text is passed through as given.
        /// </summary>
        public JsonReturnType LpChangeGroupUserRoles(JsonLpSession session, long groupId, long userId, string groupRoles, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("grouproles", groupRoles)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeGroupUserRoles, parameters, out status);
        }

        /// <summary>
        /// parentId goes out as parentid in decimal text, followed by name, description and group
        /// data.
        /// </summary>
        public JsonReturnType LpCreateGroup(JsonLpSession session, long parentId, string name, string description, string groupData, out JsonLpPasswordResetToken resetToken)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("parentid", Convert.ToString(parentId)),
                    new KeyValuePair<string, string>("name", name),
                    new KeyValuePair<string, string>("description", description),
                    new KeyValuePair<string, string>("groupdata", groupData),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpCreateGroup, parameters, out resetToken);
        }

        /// <summary>
        /// Group counterpart of LpCreateUser: it adds groupid and sends grouproles where
        /// LpCreateUser sends userroles.
        /// </summary>
        public JsonReturnType LpCreateGroupUser(JsonLpSession session, long groupId, string mail, string groupRoles, string userData, bool sendMail, out JsonLpPasswordResetToken resetToken)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("mail", mail),
                    new KeyValuePair<string, string>("grouproles", groupRoles),
                    new KeyValuePair<string, string>("userdata", userData),
                    new KeyValuePair<string, string>("sendmail", sendMail ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpCreateGroupUser, parameters, out resetToken);
        }

        /// <summary>
        /// Takes a name instead of a mail address and sends no roles or sendmail field.
        /// </summary>
        public JsonReturnType LpCreateTechnicalUser(JsonLpSession session, long groupId, string name, string userData, out JsonLpPasswordResetToken resetToken)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("name", name),
                    new KeyValuePair<string, string>("userdata", userData),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpCreateTechnicalUser, parameters, out resetToken);
        }

        /// <summary>
        /// Sends only groupid and the session.
        /// </summary>
        public JsonReturnType LpDeleteGroup(JsonLpSession session, long groupId, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpDeleteGroup, parameters, out status);
        }

        /// <summary>
        /// The reply is parsed into JsonLpGroupInformation.
        /// </summary>
        public JsonReturnType LpGetGroupInformation(JsonLpSession session, long groupId, out JsonLpGroupInformation groupInformation)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupInformation, parameters, out groupInformation);
        }

        /// <summary>
        /// Paged listing for one group id, sending groupid, limit and offset.
        /// </summary>
        public JsonReturnType LpGetGroupGroups(JsonLpSession session, long groupId, int limit, long offset, out JsonLpGroupList groupList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupGroups, parameters, out groupList);
        }

        /// <summary>
        /// level goes out as decimal text ahead of the paging fields.
        /// </summary>
        public JsonReturnType LpGetGroups(JsonLpSession session, int level, int limit, long offset, out JsonLpGroupList groupList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("level", Convert.ToString(level)),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroups, parameters, out groupList);
        }

        /// <summary>
        /// tree carries completeTree as true or false. groupid and userid are both always sent.
        /// </summary>
        public JsonReturnType LpGetGroupTickets(JsonLpSession session, long groupId, long userId, bool completeTree, int limit, long offset, out JsonLpTicketList ticketList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("tree", completeTree ? "true" : "false"),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupTickets, parameters, out ticketList);
        }

        /// <summary>
        /// Forwards with userid 0, tree=false, limit 0 and offset 0.
        /// </summary>
        public JsonReturnType LpGetGroupTickets(JsonLpSession session, long groupId, out JsonLpTicketList ticketList)
        {
            return LpGetGroupTickets(session, groupId, 0, false, 0, 0, out ticketList);
        }

        /// <summary>
        /// Paged listing for one group id. The reply is read as JsonLpUserList.
        /// </summary>
        public JsonReturnType LpGetGroupUsers(JsonLpSession session, long groupId, int limit, long offset, out JsonLpUserList userList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupUsers, parameters, out userList);
        }

        /// <summary>
        /// Forwards with userid, limit and offset all 0.
        /// </summary>
        public JsonReturnType LpGetUserGroups(JsonLpSession session, out JsonLpGroupList groupList)
        {
            return LpGetUserGroups(session, 0, 0, 0, out groupList);
        }

        /// <summary>
        /// Sends userid, limit and offset as decimal text.
        /// </summary>
        public JsonReturnType LpGetUserGroups(JsonLpSession session, long userId, int limit, long offset, out JsonLpGroupList groupList)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("userid", Convert.ToString(userId)),
                    new KeyValuePair<string, string>("limit", Convert.ToString(limit)),
                    new KeyValuePair<string, string>("offset", Convert.ToString(offset))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetUserGroups, parameters, out groupList);
        }

        /// <summary>
        /// Sends groupid and ticket, then the session.
        /// </summary>
        public JsonReturnType LpRemoveTicketFromGroup(JsonLpSession session, long groupId, string ticketIdentification, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("ticket", ticketIdentification),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpRemoveTicketFromGroup, parameters, out status);
        }

        /// <summary>
        /// seats goes out as cmcontainerseats in decimal text.
        /// </summary>
        public JsonReturnType LpChangeGroupCloudContainer(JsonLpSession session, long groupId, string containerName, int seats, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("cmcontainername", containerName),
                    new KeyValuePair<string, string>("cmcontainerseats", Convert.ToString(seats))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpChangeGroupCloudContainer, parameters, out status);
        }

        /// <summary>
        /// deleteFromCloud travels as deletefromcloud=true or false. This call has no shorthand
        /// overload.
        /// </summary>
        public JsonReturnType LpDeleteGroupCloudContainerCredential(JsonLpSession session, long groupId, bool deleteFromCloud, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("deletefromcloud", deleteFromCloud ? "true" : "false"),
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpDeleteGroupCloudContainerCredential, parameters, out status);
        }

        /// <summary>
        /// Sends only groupid and the session.
        /// </summary>
        public JsonReturnType LpGetGroupCloudContainerContext(JsonLpSession session, long groupId, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupCloudContainerContext, parameters, out content);
        }

        /// <summary>
        /// cmActId and containerName may be null. FormUrlEncodedContent writes a null value as an
        /// empty one, so the keys are still sent, for example as cmactid with nothing after the
        /// equals sign. seats is a uint here.
        /// </summary>
        public JsonReturnType LpGetGroupCloudContainerCredential(JsonLpSession session, long groupId, string? cmActId, string? containerName, uint seats, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("cmactid", cmActId),
                    new KeyValuePair<string, string>("cmcontainername", containerName),
                    new KeyValuePair<string, string>("cmcontainerseats", Convert.ToString(seats))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupCloudContainerCredential, parameters, out content);
        }

        /// <summary>
        /// Passes null for the activation id and container name and 0 for seats. These become empty
        /// cmactid and cmcontainername fields and cmcontainerseats=0.
        /// </summary>
        public JsonReturnType LpGetGroupCloudContainerCredential(JsonLpSession session, long groupId, out JsonLpContent content)
        {
            return LpGetGroupCloudContainerCredential(session, groupId, null, null, 0, out content);
        }

        /// <summary>
        /// The reply is parsed into JsonLpCloudContainerInformation.
        /// </summary>
        public JsonReturnType LpGetGroupCloudContainerInformation(JsonLpSession session, long groupId, out JsonLpCloudContainerInformation information)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupCloudContainerInformation, parameters, out information);
        }

        /// <summary>
        /// The reply is parsed into JsonLpCloudContainerSerial.
        /// </summary>
        public JsonReturnType LpGetGroupCloudContainerSerial(JsonLpSession session, long groupId, out JsonLpCloudContainerSerial serial)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpGetGroupCloudContainerSerial, parameters, out serial);
        }

        /// <summary>
        /// seriallong is sent unchanged as cmseriallong.
        /// </summary>
        public JsonReturnType LpImportGroupCloudContainer(JsonLpSession session, long groupId, string seriallong, out JsonLpContent content)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("cmseriallong", seriallong)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpImportGroupCloudContainer, parameters, out content);
        }

        /// <summary>
        /// Sends only groupid and the session.
        /// </summary>
        public JsonReturnType LpResetGroupCloudContainerCredential(JsonLpSession session, long groupId, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId))
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpResetGroupCloudContainerCredential, parameters, out status);
        }

        /// <summary>
        /// The update text is passed through unchanged as the update field.
        /// </summary>
        public JsonReturnType LpSetGroupCloudContainerUpdate(JsonLpSession session, long groupId, string update, out JsonLpStatus status)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("groupid", Convert.ToString(groupId)),
                    new KeyValuePair<string, string>("update", update)
                };
            AddSessionToParameters(session, ref parameters);
            return CreateAndParseRequest(_urlLpSetGroupCloudContainerUpdate, parameters, out status);
        }

        /// <summary>
        /// Appends three fields to the caller's list in place. Id, Mail and Token are read straight
        /// off session, so a null session throws before any request is sent, instead of producing a
        /// return code.
        /// </summary>
        private static void AddSessionToParameters(JsonLpSession session, ref List<KeyValuePair<string, string>> parameters)
        {
            parameters.Add(new KeyValuePair<string, string>("sessionid", Convert.ToString(session.Id)));
            parameters.Add(new KeyValuePair<string, string>("sessionmail", session.Mail));
            parameters.Add(new KeyValuePair<string, string>("sessiontoken", session.Token));
        }

        /// <summary>
        /// Common body for every license update. All nine fields are always present, unused ones as
        /// empty strings, and lcaction picks the operation. _comment is read here, so the Comment
        /// value at call time is the one sent.
        /// </summary>
        private JsonReturnType DoLicenseUpdate(string ticket, uint firmCode, string context, string licensesIds, string cmActId, string serial, string oldCmActSerial, List<UrlParameter>? additionalParameter, string licenseUpdateType, out JsonUpdate update)
        {
            List<KeyValuePair<string, string>> parameters = new List<KeyValuePair<string, string>>()
                {
                    new KeyValuePair<string, string>("id", ticket),
                    new KeyValuePair<string, string>("firmcode", Convert.ToString(firmCode)),
                    new KeyValuePair<string, string>("context", context),
                    new KeyValuePair<string, string>("ticketlicenseids", licensesIds),
                    new KeyValuePair<string, string>("lcaction", licenseUpdateType),
                    new KeyValuePair<string, string>("cmserial", serial),
                    new KeyValuePair<string, string>("oldcmactserial", oldCmActSerial),
                    new KeyValuePair<string, string>("cmactid", cmActId),
                    new KeyValuePair<string, string>("comment", _comment)
                };
            // Extra parameters are appended after the fixed fields and before the shared ones, in
            // list order. A name that repeats a fixed key, such as context, is sent twice, because
            // the form encoder keeps every pair.
            if (additionalParameter != null)
            {
                foreach (UrlParameter parameter in additionalParameter)
                {
                    parameters.Add(new KeyValuePair<string, string>(parameter.name, parameter.value));
                }
            }
            return CreateAndParseRequest(_urlLicenseUpdate, parameters, out update);
        }

        /// <summary>
        /// Appends the shared fields to the list it is given, which changes the caller's list.
        /// Handing it the same list twice would send those fields twice, but every public method
        /// builds a fresh list per call.
        /// </summary>
        private JsonReturnType CreateAndParseRequest<T>(string function, List<KeyValuePair<string, string>> parameters, out T? jsonObject)
        {
            // lang and requiredversion come from instance state at this moment; modus is always
            // the text gateway.
            parameters.Add(new KeyValuePair<string, string>("lang", _lang));
            parameters.Add(new KeyValuePair<string, string>("modus", "gateway"));
            parameters.Add(new KeyValuePair<string, string>("requiredversion", _requiredVersion));

            // Set before the request, so every early return leaves the out value at its default.
            jsonObject = default(T);
            JsonReturnType result = DoHttpRequest(function, parameters.ToArray(), out string response, out string message);
            // For these three outcomes the reply is missing or unreadable, so the typed parse is
            // skipped. ClientError and ServerError fall through, so the typed object is also
            // filled from an error reply.
            if (result == JsonReturnType.ServerNotFound || result == JsonReturnType.TemporarilyUnreachable || result == JsonReturnType.ServerFormatError)
            {
                return result;
            }

            // The same reply text is parsed a second time, now into T. After an UnknownError from
            // DoHttpRequest the response is empty, and parsing empty text throws, so the catch
            // again yields UnknownError.
            try
            {
                jsonObject = JsonSerializer.Deserialize<T>(response, _jsonSerializerOptions);
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return JsonReturnType.UnknownError;
            }

            // Returns the code chosen by DoHttpRequest. Ok therefore means the return code was 0
            // and the typed parse did not throw.
            return result;
        }

        /// <summary>
        /// Sends the POST, then parses the reply as JsonMessage to read its return code. Code 0
        /// gives Ok, the single code 403046401 gives ServerError, and any other code gives
        /// ClientError. A reply that is not valid JSON or lacks ReturnMessage gives
        /// ServerFormatError.
        /// </summary>
        private JsonReturnType DoHttpRequest(string function, KeyValuePair<string, string>[] parameters, out string response, out string message)
        {
            message = "";
            response = "";

            try
            {
                // The async POST runs on a thread-pool thread, and GetAwaiter().GetResult() blocks the caller
                // until it ends, so every public method waits out the whole round trip. No timeout
                // is set here, so HttpClient's default of 100 seconds applies.
                Task<string> task = Task<string>.Run(delegate ()
                {
                    return DoHttpRequestAsync(function, parameters);
                });
                response = task.GetAwaiter().GetResult();
                try
                {
                    JsonMessage? jsonMessage = JsonSerializer.Deserialize<JsonMessage>(response, _jsonSerializerOptions);
                    // A reply that parses but lacks ReturnMessage, or is the literal JSON null,
                    // counts as a format error, not as success.
                    if (jsonMessage?.ReturnMessage == null)
                    {
                        return JsonReturnType.ServerFormatError;
                    }

                    // Example: a ReturnCode of 0 gives Ok; a ReturnCode of 1 misses both checks
                    // and gives ClientError.
                    if (jsonMessage.ReturnMessage.ReturnCode == 0)
                    {
                        return JsonReturnType.Ok;
                    }
                    if (jsonMessage.ReturnMessage.ReturnCode == 403046401)
                    {
                        return JsonReturnType.ServerError;
                    }
                    return JsonReturnType.ClientError;
                }
                catch
                {
                    // Any failure to parse the reply as JSON, such as a body of plain HTML, lands
                    // here and leaves message empty.
                    return JsonReturnType.ServerFormatError;
                }
            }
            catch (HttpRequestException ex)
            {
                if (ex.StatusCode == HttpStatusCode.ServiceUnavailable)
                {
                    return JsonReturnType.TemporarilyUnreachable;
                }
                message = ex.Message;
                return JsonReturnType.ServerNotFound;
            }
            catch (Exception ex)
            {
                // Any failure not caught above copies its exception text into message and yields
                // UnknownError. This includes a base URL that can't be parsed.
                message = ex.Message;
                return JsonReturnType.UnknownError;
            }
        }

        /// <summary>
        /// Creates a new HttpClient for each call and disposes it when the method returns. The body
        /// is sent as application/x-www-form-urlencoded, with the pairs in list order.
        /// </summary>
        private async Task<string> DoHttpRequestAsync(string function, KeyValuePair<string, string>[] parameters)
        {
            using HttpClient client = new HttpClient();

            // function is resolved against this base by standard URI rules. If the base path does
            // not end in a slash, its last segment is replaced: a base path of /api gives
            // /doLpLogin.php, while /api/ gives /api/doLpLogin.php.
            client.BaseAddress = new Uri(_urlServer);
            FormUrlEncodedContent content = new FormUrlEncodedContent(parameters);

            // Every request is a POST; the parameters never appear in the query string.
            HttpResponseMessage response = await client.PostAsync(function, content);

            // A non-success status throws HttpRequestException, carrying the status code, before
            // the body is read, so error bodies are never parsed.
            response.EnsureSuccessStatusCode();

            // The body is decoded using the charset named in the response headers when one is
            // given, and returned whole as a string.
            return await response.Content.ReadAsStringAsync();
        }
    }
}
