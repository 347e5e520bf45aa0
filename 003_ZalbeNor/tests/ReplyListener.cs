using System.Net;
using System.Net.Sockets;
using System.Text;

namespace ZalbeNor.Tests
{
    /// <summary>
    /// Test helper: an HTTP listener on 127.0.0.1 that answers every request with the given status
    /// and body, and keeps the form body of the last request.
    /// </summary>
    public sealed class ReplyListener : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();

        public ReplyListener(int status, string body)
        {
            Url = $"http://127.0.0.1:{FreePort()}/";
            _listener.Prefixes.Add(Url);
            _listener.Start();
            _ = Task.Run(async () =>
            {
                while (_listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await _listener.GetContextAsync(); }
                    catch (Exception) { return; }
                    using (var reader = new StreamReader(context.Request.InputStream))
                        LastForm = reader.ReadToEnd();
                    var bytes = Encoding.UTF8.GetBytes(body);
                    context.Response.StatusCode = status;
                    context.Response.OutputStream.Write(bytes);
                    context.Response.Close();
                }
            });
        }

        public string Url { get; }
        public string? LastForm { get; private set; }

        /// <summary>
        /// A port on 127.0.0.1 that nothing listens on at the moment.
        /// </summary>
        public static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public void Dispose() => _listener.Close();
    }

    /// <summary>
    /// The gateway stand-in, started in this process on a free 127.0.0.1 port.
    /// </summary>
    public sealed class GatewayStandIn : IDisposable
    {
        private readonly HttpListener _listener;

        public GatewayStandIn()
        {
            var port = ReplyListener.FreePort();
            _listener = Gateway.Program.Start(port);
            Url = $"http://127.0.0.1:{port}/";
        }

        public string Url { get; }

        public void Dispose() => _listener.Close();
    }
}
