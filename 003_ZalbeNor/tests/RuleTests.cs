using System.Text.Json;
using ZalbeNor.converter;
using ZalbeNor.data;

namespace ZalbeNor.Tests
{
    /// <summary>
    /// The rules the calls rest on: reply mapping, form fields, converters and data rules.
    /// </summary>
    public class RuleTests
    {
        private static readonly JsonLpSession Session = new JsonLpSession { Id = 7, Mail = "a@b", Token = "tok" };

        [Fact]
        public void NoServer_GivesServerNotFound()
        {
            var gateway = new GatewayCall($"http://127.0.0.1:{ReplyListener.FreePort()}/");
            Assert.Equal(JsonReturnType.ServerNotFound, gateway.GetTicketInformation("T-1", out var ticket));
            Assert.Null(ticket);
        }

        [Theory]
        [InlineData(503, "", JsonReturnType.TemporarilyUnreachable)]
        [InlineData(200, "<html>not json</html>", JsonReturnType.ServerFormatError)]
        [InlineData(200, "{\"Result\":{}}", JsonReturnType.ServerFormatError)]
        [InlineData(200, "{\"ReturnMessage\":{\"ReturnCode\":403046401}}", JsonReturnType.ServerError)]
        public void Reply_MapsToReturnType(int status, string body, JsonReturnType expected)
        {
            using var server = new ReplyListener(status, body);
            Assert.Equal(expected, new GatewayCall(server.Url).LpLogin("a@b", "pw", out _));
        }

        [Fact]
        public void CodeZero_GivesOkWithTypedResult()
        {
            using var server = new ReplyListener(200,
                "{\"ReturnMessage\":{\"ReturnCode\":0},\"Result\":{\"CmContainerTypes\":[{\"type\":1000,\"FirmCode\":6000010,\"CmActId\":\"3000\"}]," +
                "\"Tickets\":[{\"Id\":\"T-1\",\"Licenses\":[{\"Id\":4,\"ActionMask\":9}]}]}}");
            Assert.Equal(JsonReturnType.Ok, new GatewayCall(server.Url).GetTicketInformation("T-1", out var ticket));
            var type = Assert.Single(ticket.Result!.CmContainerTypes!);
            Assert.Equal((1000u, 6000010u, "3000"), (type.Id, type.FirmCode, type.CmActId));
            Assert.True(ticket.Result.Tickets![0].Licenses![0].ActionConfirm);
        }

        [Fact]
        public void LicenseUpdates_SendAllFieldsInOrder()
        {
            using var server = new ReplyListener(200, "{\"ReturnMessage\":{\"ReturnCode\":0}}");
            var gateway = new GatewayCall(server.Url) { Comment = "note", Language = "de" };
            gateway.DoDeactivation("T-1", 6000010, "ctx", "4", "3000", "1-2", out _);
            Assert.Equal("id=T-1&firmcode=6000010&context=ctx&ticketlicenseids=4&lcaction=deactivate&cmserial=1-2&oldcmactserial=&cmactid=3000" +
                         "&comment=note&lang=de&modus=gateway&requiredversion=2405", server.LastForm);

            gateway.DoActivation("T-1", 6000010, "ctx", "4", "3000", [new UrlParameter { name = "extra", value = "x" }], out _);
            Assert.Equal("id=T-1&firmcode=6000010&context=ctx&ticketlicenseids=4&lcaction=get&cmserial=&oldcmactserial=&cmactid=3000" +
                         "&comment=note&extra=x&lang=de&modus=gateway&requiredversion=2405", server.LastForm);
        }

        [Fact]
        public void PortalCalls_SendSessionAfterTheirFields()
        {
            using var server = new ReplyListener(200, "{\"ReturnMessage\":{\"ReturnCode\":0}}");
            new GatewayCall(server.Url).LpGetUsers(Session, 10, 20, out _);
            Assert.Equal("limit=10&offset=20&sessionid=7&sessionmail=a%40b&sessiontoken=tok&lang=en&modus=gateway&requiredversion=2405",
                server.LastForm);
        }

        [Theory]
        [InlineData("\"42\"")]
        [InlineData("\"0x2a\"")]
        [InlineData("42")]
        public void UInt32Converter_ReadsDecimalTextHexTextAndNumbers(string json)
        {
            var options = new JsonSerializerOptions { Converters = { new UInt32Converter() } };
            Assert.Equal(42u, JsonSerializer.Deserialize<uint>(json, options));
        }

        [Theory]
        [InlineData("1000", JsonCmContainerType.CmContainerType.CmDongle)]
        [InlineData("2ZZZ", JsonCmContainerType.CmContainerType.CmCloudLiteContainer)]
        [InlineData("2yyy", JsonCmContainerType.CmContainerType.CustomLicensing)]
        [InlineData("2001", JsonCmContainerType.CmContainerType.CmActLicense)]
        [InlineData("3001", JsonCmContainerType.CmContainerType.CmCloudContainer)]
        public void GetCmContainerType_ByCmActId(string cmActId, JsonCmContainerType.CmContainerType expected)
        {
            Assert.Equal(expected, new JsonCmContainerType { FirmCode = 6000010, CmActId = cmActId }.GetCmContainerType());
        }

        [Theory]
        [InlineData(5999999u, "3001")]
        [InlineData(6000010u, "300")]
        [InlineData(6000010u, "4001")]
        public void GetCmContainerType_ThrowsForUnsupported(uint firmCode, string cmActId)
        {
            Assert.Throws<Exception>(() => new JsonCmContainerType { FirmCode = firmCode, CmActId = cmActId }.GetCmContainerType());
        }

        [Fact]
        public void License_ActionsFollowTheirBits()
        {
            var license = new JsonLicense
            {
                ActionMask = (uint)(JsonLicense.Action.Activate | JsonLicense.Action.Withdraw | JsonLicense.Action.Renew)
            };
            Assert.Equal([true, false, false, false, true, false, true],
                [license.ActionActivate, license.ActionDeactivate, license.ActionReactivate, license.ActionConfirm,
                 license.ActionWithdraw, license.ActionReplace, license.ActionRenew]);
        }
    }
}
