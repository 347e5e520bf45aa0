using static ZalbeNor.CodeMeterWrapper;

namespace ZalbeNor.Tests
{
    /// <summary>
    /// Each part of the library through its stand-in, which refuses.
    /// </summary>
    public class StandInTests : IClassFixture<GatewayStandIn>
    {
        private readonly GatewayCall _gateway;
        private readonly JsonLpSession _session = new JsonLpSession { Id = 7, Mail = "user@example.invalid", Token = "token" };

        public StandInTests(GatewayStandIn gateway)
        {
            _gateway = new GatewayCall(gateway.Url);
        }

        private static void AssertRefused(string script, JsonReturnType result, JsonMessage? reply)
        {
            Assert.Equal(JsonReturnType.ClientError, result);
            Assert.Equal(Gateway.Program.RefusalCode, reply!.ReturnMessage!.ReturnCode);
            Assert.StartsWith(script + ":", reply.ReturnMessage.ErrorText);
        }

        [Fact]
        public void TicketAndLicenseInformation()
        {
            AssertRefused("doGetTicketInformation2.php", _gateway.GetTicketInformation("T-1", true, out var ticket), ticket);
            Assert.Null(ticket.Result);
            AssertRefused("doGetAutoUpdateInformation2.php", _gateway.GetAutoupdateInformation("1-2", out var auto), auto);
            AssertRefused("doGetLicenseInformationFile2.php", _gateway.GetLicenseInformationFile(6000010, "3000", out var file), file);
        }

        [Fact]
        public void LicenseUpdates()
        {
            AssertRefused("doLicenseUpdate2.php", _gateway.DoActivation("T-1", 6000010, "ctx", "1", "3000", out var update), update);
            Assert.Null(update.Result);
            AssertRefused("doConfirmLicenseUpdate2.php", _gateway.ConfirmLicenseUpdate("ctx", "T-1", "1-2", out var confirmation), confirmation);
            AssertRefused("doGetLicenseUpdateAgain2.php", _gateway.DoLicenseUpdateAgain("T-1", "1-2", out var again), again);
        }

        [Fact]
        public void PortalSignInAndAccount()
        {
            AssertRefused("doLpLogin.php", _gateway.LpLogin("user@example.invalid", "secret", out var login), login);
            Assert.Null(login.Result);
            AssertRefused("doLpGetUserInformation.php", _gateway.LpGetUserInformation(_session, out var user), user);
            AssertRefused("doLpLogout.php", _gateway.LpLogout(_session, out var logout), logout);
        }

        [Fact]
        public void PortalUsersGroupsAndTickets()
        {
            AssertRefused("doLpGetUsers.php", _gateway.LpGetUsers(_session, 10, 0, out var users), users);
            Assert.Null(users.Result);
            AssertRefused("doLpGetGroups.php", _gateway.LpGetGroups(_session, 1, 10, 0, out var groups), groups);
            AssertRefused("doLpGetTickets.php", _gateway.LpGetTickets(_session, 10, 0, out var tickets), tickets);
        }

        [Fact]
        public void PortalCloudContainers()
        {
            AssertRefused("doLpGetUserCloudContainerSerial.php", _gateway.LpGetUserCloudContainerSerial(_session, out var serial), serial);
            Assert.Null(serial.Result);
            AssertRefused("doLpGetGroupCloudContainerContext.php", _gateway.LpGetGroupCloudContainerContext(_session, 3, out var context), context);
        }

        [Fact]
        public void LocalContainersAreRefused()
        {
            Assert.Equal("", new CodeMeterWrapper(6000010, 1).CmContainerSerial);

            var wrapper = new CodeMeterWrapper("1-2");
            Assert.Null(wrapper.GetContainerType());
            Assert.Empty(wrapper.GetCmContainerList(CMWCleanup.All));
            Assert.False(wrapper.CheckIfContainerExists());
            Assert.True(wrapper.CheckIfContainerIsInvalid());
            Assert.True(wrapper.CheckIfContainerIsBroken());
            Assert.False(wrapper.GetRemoteContext("1-2", out var context));
            Assert.Equal("", context);
            Assert.False(wrapper.SetRemoteUpdate(Convert.ToBase64String([1, 2]), out var newSerial));
            Assert.Null(newSerial);
            Assert.False(wrapper.RemoveCmActContainer());
        }
    }
}
