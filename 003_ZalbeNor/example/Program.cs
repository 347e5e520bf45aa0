// Example client of 003_ZalbeNor: calls the gateway as a client would, then lists the local
// licence containers. Usage: Example GATEWAY_URL (e.g. the gateway stand-in's URL).
using ZalbeNor;

namespace ZalbeNor.Example
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: Example GATEWAY_URL");
                return 2;
            }
            var gateway = new GatewayCall(args[0]);

            var result = gateway.GetTicketInformation("EXAMPLE-TICKET", out var ticketInformation);
            Print("GetTicketInformation", result, ticketInformation);

            result = gateway.DoActivation("EXAMPLE-TICKET", 6000010, "", "1", "3000", out var update);
            Print("DoActivation", result, update);

            result = gateway.LpLogin("user@example.invalid", "password", out var loginSession);
            Print("LpLogin", result, loginSession);

            var session = loginSession?.Result?.Session ?? new JsonLpSession();
            result = gateway.LpGetUsers(session, 10, 0, out var userList);
            Print("LpGetUsers", result, userList);

            var wrapper = new CodeMeterWrapper(6000010, 1);
            Console.WriteLine($"Container of firm code 6000010, product 1: '{wrapper.CmContainerSerial}'");
            Console.WriteLine($"Local containers: {wrapper.GetCmContainerList().Length}");
            Console.WriteLine($"Status: exists {wrapper.CheckIfContainerExists()}, invalid {wrapper.CheckIfContainerIsInvalid()}, " +
                              $"disconnected {wrapper.CheckIfContainerIsDisconnected()}, broken {wrapper.CheckIfContainerIsBroken()}");
            return 0;
        }

        private static void Print(string call, JsonReturnType result, JsonMessage? reply)
        {
            Console.WriteLine($"{call}: {result}, {reply?.ReturnMessage?.ErrorText ?? "(no reply text)"}");
        }
    }
}
