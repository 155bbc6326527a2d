// Stand-in for the maker's data services (DataService), which this program cannot reach. A request
// for service S and path P is answered from the file stubs/data/DataService/S/P (P empty: the
// parameter RESOURCE, else "index");
// the serial parameters name the file more closely: P with "section=X" reads P/X. Every answer needs
// a signed-in user (401 otherwise); the user administration service (ALVATECAdmin) answers the
// signed-in user's entry of ALVATECAdmin/users.json, under the key USER-SERIAL. The market data
// services (DFSnapshot, TickHistory, TS) compute their answers from trades (MarketDataServices), the
// economic-analysis service converts formulas (EconomicAnalysisService), the sidebar's formula
// service answers from its formula library (FuelService), the logo service searches its companies
// (LogoService), the template library keeps
// each user's recently viewed templates (TemplateLibraryService), the Vault keeps each user's files,
// urls and tags (VaultService), the user settings service its layers of settings
// (UserSettingsService), the benchmark resolution service resolves benchmarks per ticker
// (BenchmarkService), the =FDS formula service evaluates formulas on the formula service's
// stand-in (EqualsFdsFqlService). A file's answer carries its bytes
// and, as Etag, their MD5.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;

namespace BelreVo.Interop.DataService
{
    [Guid("C0D93A57-4E1B-4F82-A6C9-7B2E5D8F1A30")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class ExecutorClass : Executor
    {
        public IRequest CreateRequest(string serviceName, string path)
        {
            return new Request(serviceName, path);
        }

        public IResponse Execute(IRequest request)
        {
            return Answer((Request)request);
        }

        public IReceiver AsyncExecute(IRequest request, IReceiverCallback callback)
        {
            var receiver = new Receiver();
            ThreadPool.QueueUserWorkItem(_ =>
            {
                var response = Answer((Request)request);
                receiver.Response = response;
                if (!receiver.Cancelled)
                    callback?.OnResponseReceived(response);
                receiver.Ready = true;
            });
            return receiver;
        }

        /// <summary>
        /// The stand-in answers the whole request at once: one chunk, then the stream's end
        /// (success when the answer is).
        /// </summary>
        public IStreamReceiver StreamAsyncExecute(IRequest request, IStreamReceiverCallback callback)
        {
            var receiver = new Receiver();
            ThreadPool.QueueUserWorkItem(_ =>
            {
                var response = Answer((Request)request);
                if (!receiver.Cancelled)
                    callback.OnDataReceived(response.DataAsBinary, response.RequestSucceeded() ? StreamStatus_t.STREAM_STATUS_SUCCESS : StreamStatus_t.STREAM_STATUS_FAILURE, response);
                receiver.Ready = true;
            });
            return receiver;
        }

        private static Response Answer(Request request)
        {
            if (!StandInSignIn.IsSignedIn)
                return new Response(401, "Unauthorized", string.Empty);

            if (request.ServiceName == "ALVATECAdmin" || request.ServiceName == "FDSAdmin")
                return UserAdministration();

            if (request.ServiceName == EconomicAnalysisService.ServiceName)
            {
                string body, error;
                var status = EconomicAnalysisService.Answer(request.Path, request.Data, out body, out error);
                var response = new Response(status, status == 200 ? "OK" : "Refused", body);
                if (error != null)
                    response.Headers["ICS_ERROR"] = error;
                return response;
            }

            if (request.ServiceName == VaultService.ServiceName)
                return VaultService.Answer(request.Path, request.HttpMethod, request.Parameters, request.Headers, request.Data);

            if (request.ServiceName == UserSettingsService.ServiceName)
                return UserSettingsService.Answer(DataDirectory, request.Path, request.HttpMethod, request.Parameters, request.Data);

            Response logoAnswer;
            if (LogoService.TryAnswer(DataDirectory, request.ServiceName, request.Path, request.Parameters, out logoAnswer))
                return logoAnswer;

            Response fqlAnswer;
            if (EqualsFdsFqlService.TryAnswer(request.ServiceName, request.Parameters, out fqlAnswer))
                return fqlAnswer;

            Response templateLibraryAnswer;
            if (TemplateLibraryService.TryAnswer(request.ServiceName, request.Path, request.HttpMethod, request.Parameters, out templateLibraryAnswer))
                return templateLibraryAnswer;

            string answer;
            if (FuelService.TryAnswer(Path.Combine(DataDirectory, FuelService.ServiceName), request.ServiceName, request.Parameters, request.Data, out answer))
                return new Response(200, "OK", answer);

            if (BenchmarkService.TryAnswer(DataDirectory, request.ServiceName, request.Parameters, out answer))
                return new Response(200, "OK", answer);

            if (MarketDataServices.TryAnswer(DataDirectory, request.ServiceName, request.Path, request.Parameters, out answer))
                return new Response(200, "OK", answer);

            string resource;
            var file = Path.Combine(DataDirectory, request.ServiceName, string.IsNullOrEmpty(request.Path)
                ? (request.Parameters.TryGetValue("RESOURCE", out resource) ? resource : "index") : Uri.UnescapeDataString(request.Path));
            string section;
            if (request.Parameters.TryGetValue("section", out section))
                file = Path.Combine(file, section);
            if (!File.Exists(file))
                return new Response(404, "Not Found", string.Empty);
            var content = new Response(200, "OK", File.ReadAllBytes(file));
            using (var md5 = System.Security.Cryptography.MD5.Create())
                content.Headers["Etag"] = "\"" + BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(file))).Replace("-", "").ToLowerInvariant() + "\"";
            return content;
        }

        private static Response UserAdministration()
        {
            var users = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(DataDirectory, "ALVATECAdmin", "users.json")));
            var key = StandInSignIn.UserName + "-" + StandInSignIn.Serial;
            var entry = users[key];
            if (entry == null)
                return new Response(404, "Not Found", string.Empty);
            return new Response(200, "OK", new Newtonsoft.Json.Linq.JObject { { key, entry } }.ToString(Newtonsoft.Json.Formatting.None));
        }

        /// <summary>
        /// BELREVO_STUB_DATA names the data folder, else the first stubs/data above the running program.
        /// </summary>
        internal static string DataDirectory
        {
            get
            {
                var root = Environment.GetEnvironmentVariable("BELREVO_STUB_DATA");
                for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); string.IsNullOrEmpty(root) && dir != null; dir = dir.Parent)
                {
                    var candidate = Path.Combine(dir.FullName, "stubs", "data");
                    if (Directory.Exists(candidate))
                        root = candidate;
                }
                return Path.Combine(root ?? string.Empty, "DataService");
            }
        }

        private class Request : IRequest
        {
            public string ServiceName { get; }
            public string Path { get; }
            public string ResourceLocation => Path;
            public readonly Dictionary<string, string> Parameters = new Dictionary<string, string>();
            public readonly Dictionary<string, string> Headers = new Dictionary<string, string>();

            public Request(string serviceName, string path)
            {
                ServiceName = serviceName;
                Path = path;
            }

            public void SetAllowResync(bool allowResync)
            {
            }

            public void SetRawParameters(ParameterType_t type, string parameters)
            {
                foreach (var pair in parameters.Split('&').Where(p => p.Length > 0))
                {
                    var at = pair.IndexOf('=');
                    Parameters[at < 0 ? pair : pair.Substring(0, at)] = at < 0 ? string.Empty : Uri.UnescapeDataString(pair.Substring(at + 1));
                }
            }

            public void SetHeader(string name, string value)
            {
                Headers[name] = value;
            }

            public void SetParameter(ParameterType_t type, string name, string value)
            {
                Parameters[name] = value;
            }

            public Array GetHeaders()
            {
                var headers = new string[Headers.Count, 2];
                int row = 0;
                foreach (var header in Headers)
                {
                    headers[row, 0] = header.Key;
                    headers[row, 1] = header.Value;
                    row++;
                }
                return headers;
            }

            public HttpMethod_t HttpMethod { get; set; }

            public byte[] Data { get; set; }

            public int AuthDialogTimeout { get; set; }

            public uint Timeout { get; set; }

            public void EnableLongRunningRequest(uint waitForFirstResponseChunkSec, uint connectTimeoutSec, uint sendReceiveTimeoutSec)
            {
            }

            /// <summary>The stand-in answers at once: there is no progress to report.</summary>
            public void SetProgressCallback(IProgressCallback callback)
            {
            }

            /// <summary>The stand-in keeps no cache: every answer comes from its data.</summary>
            public void DisallowCachedResponse()
            {
            }

            public void RequireRevalidationForCachedResponse()
            {
            }
        }

        internal class Response : IResponse
        {
            public Response(int statusCode, string statusText, string data)
                : this(statusCode, statusText, System.Text.Encoding.UTF8.GetBytes(data ?? string.Empty))
            {
            }

            public Response(int statusCode, string statusText, byte[] data)
            {
                StatusCode = (uint)statusCode;
                StatusText = statusText;
                _data = data;
            }

            private readonly byte[] _data;

            public readonly Dictionary<string, string> Headers = new Dictionary<string, string>();

            public uint StatusCode { get; }
            public string StatusText { get; }
            public string DataAsString => System.Text.Encoding.UTF8.GetString(_data);
            public Array DataAsBinary => _data;

            public string GetHeaderValue(string name)
            {
                string value;
                return Headers.TryGetValue(name, out value) ? value : null;
            }

            public bool RequestSucceeded()
            {
                return StatusCode == 200;
            }

            public uint StatusLevel => StatusCode / 100 * 100;
        }

        private class Receiver : IReceiver, IStreamReceiver
        {
            public volatile bool Cancelled;
            public volatile bool Ready;
            public volatile IResponse Response;

            public bool IsResponseReady()
            {
                return Ready;
            }

            public IResponse ReceiveResponse(uint timeout)
            {
                var waited = System.Diagnostics.Stopwatch.StartNew();
                while (!Ready && waited.ElapsedMilliseconds < timeout)
                    Thread.Sleep(10);
                return Ready ? Response : new Response((int)RequestStatus.PENDING, "Pending", string.Empty);
            }

            public void CancelRequest()
            {
                Cancelled = true;
            }
        }
    }

    [Guid("A8C43E19-7F25-4B6D-9E01-2D5B8F3C6A74")]
    [ComVisible(true)]
    public interface IAuthDialog
    {
        bool IsOnline();
        bool LogOn();
        void InitializeOnMainThread();
        void SetParentWindow(int hwnd);
    }

    [ComImport]
    [Guid("3265CED8-C96E-4761-A60D-CECB3FB2BB48")]
    [CoClass(typeof(AuthDialogClass))]
    public interface AuthDialog : IAuthDialog
    {
    }

    [Guid("5B8D2F41-9E6A-4C37-B0D5-3A1F7E4C8B29")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AuthDialogClass : IAuthDialog
    {
        /// <summary>
        /// Online when someone is signed in to the stand-in.
        /// </summary>
        public bool IsOnline()
        {
            return StandInSignIn.IsSignedIn;
        }

        /// <summary>
        /// The stand-in shows no sign-in dialog: it answers whether someone is signed in.
        /// </summary>
        public bool LogOn()
        {
            return StandInSignIn.IsSignedIn;
        }

        /// <summary>
        /// The stand-in's sign-in needs no window of the main thread.
        /// </summary>
        public void InitializeOnMainThread()
        {
        }

        /// <summary>
        /// The stand-in shows no dialog, so it has no parent window to keep.
        /// </summary>
        public void SetParentWindow(int hwnd)
        {
        }
    }
}
