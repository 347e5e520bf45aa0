// Stand-in for the licence gateway server that 003's GatewayCall posts its form requests to. It
// listens on 127.0.0.1 at the port given on its command line. The gateway is a licence server, so
// every script gets a refusal: a JSON reply whose ReturnMessage carries a non-zero ReturnCode and
// an ErrorText naming the script that refused. Nothing else is ever given.
using System.Net;
using System.Text.Json;

namespace Gateway
{
    public static class Program
    {
        /// <summary>
        /// Return code of every refusal.
        /// </summary>
        public const uint RefusalCode = 403;

        /// <summary>
        /// Usage: Gateway PORT. Runs until the process is ended.
        /// </summary>
        public static int Main(string[] args)
        {
            if (args.Length != 1 || !int.TryParse(args[0], out var port))
            {
                Console.Error.WriteLine("usage: Gateway PORT");
                return 2;
            }
            using var listener = Start(port);
            Console.WriteLine($"Gateway stand-in on http://127.0.0.1:{port}/ refuses every script; Ctrl+C ends it.");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>
        /// Starts answering on 127.0.0.1 at the port until the listener is stopped.
        /// </summary>
        public static HttpListener Start(int port)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            _ = Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try
                    {
                        context = await listener.GetContextAsync();
                    }
                    catch (Exception)
                    {
                        return;
                    }
                    Refuse(context);
                }
            });
            return listener;
        }

        private static void Refuse(HttpListenerContext context)
        {
            var script = Path.GetFileName(context.Request.Url!.AbsolutePath);
            var reply = new
            {
                ReturnMessage = new
                {
                    ReturnCode = RefusalCode,
                    ErrorText = $"{script}: refused by the gateway stand-in, no licence is given.",
                },
            };
            var body = JsonSerializer.SerializeToUtf8Bytes(reply);
            context.Response.ContentType = "application/json";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body);
            context.Response.Close();
        }
    }
}
