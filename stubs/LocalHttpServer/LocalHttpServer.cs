// What the stand-in servers (stubs/ContributionServer, stubs/UpdateServer) share: an HTTP listener on
// this machine (http://localhost:PORT/, a free port for 0) whose loop hands each request to the
// server's Answer (500 with the message when it throws), and the folder of their data.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LocalHttpServer
{
    public abstract class LocalHttpServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();

        /// <summary>
        /// The server's address, ending with a slash.
        /// </summary>
        public string Url { get; private set; }

        protected LocalHttpServer(int port)
        {
            Url = "http://localhost:" + (port == 0 ? FreePort() : port) + "/";
            _listener.Prefixes.Add(Url);
            _listener.Start();
            new Thread(Serve) { IsBackground = true, Name = GetType().Name }.Start();
        }

        public virtual void Dispose()
        {
            _listener.Close();
        }

        protected abstract void Answer(HttpListenerContext context);

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    Answer(context);
                }
                catch (Exception e)
                {
                    Reply(context.Response, 500, Encoding.UTF8.GetBytes(e.Message));
                }
            }
        }

        protected static void Reply(HttpListenerResponse response, int status, byte[] body)
        {
            response.StatusCode = status;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.Close();
        }

        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>
        /// The server's folder under the data folder: BELREVO_STUB_DATA names that, else the first
        /// stubs/data above the running program.
        /// </summary>
        protected static string DataFolder(string server)
        {
            var root = Environment.GetEnvironmentVariable("BELREVO_STUB_DATA");
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); string.IsNullOrEmpty(root) && dir != null; dir = dir.Parent)
            {
                var candidate = Path.Combine(dir.FullName, "stubs", "data");
                if (Directory.Exists(candidate))
                    root = candidate;
            }
            return Path.Combine(root ?? string.Empty, server);
        }
    }
}
