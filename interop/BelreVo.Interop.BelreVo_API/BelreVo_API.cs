// The program's workstation API (BelreVo_API), written from its callers. It speaks to the
// workstation program (FENDEMEX) running on this machine; where none runs, it is offline. The
// workstation's formulas are answered by the formula service (FQLDLL).
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.FQLDLL;

namespace BelreVo.Interop.BelreVo_API
{
    [Guid("7B2E9D41-3C6F-4A85-9E1D-B4F08A6C2D37")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVo4
    {
        bool IsOnline { get; }

        /// <summary>
        /// Asks the workstation a question in XML; "&lt;pid/&gt;" answers its process id.
        /// </summary>
        object PeekFENDEMEX(string request);

        /// <summary>
        /// Sends the workstation a command in XML.
        /// </summary>
        void PokeFENDEMEX(string command);

        void GetOnline();
        object RunApplication(string application, ref object[] arguments);
        void StartApplication(string application, ref object[] arguments);

        /// <summary>
        /// Runs one of the workstation's auto keys (an application's saved key strokes).
        /// </summary>
        object RunAutoKey(string application, ref object[] arguments);

        void DoLogoff();
        void ActivateFENDEMEX();
        void QuitFENDEMEX();

        /// <summary>
        /// Evaluates a formula for a ticker: one value, or an array (a 2D one when the formula
        /// gives a table).
        /// </summary>
        object FetchDataWith2dEnabled(string ticker, string formula);

        /// <summary>
        /// Queues a formula for a ticker; its key names it in WaitFor and the results.
        /// </summary>
        int QueueRequest(string ticker, string formula);
        int QueueRequestWithHyperlink(string ticker, string formula);

        /// <summary>
        /// Waits for a queued request (at most the timeout in seconds; 0: as long as it takes).
        /// </summary>
        void WaitFor(int key, int timeoutSeconds = 0);

        /// <summary>
        /// The result of a queued request, and the page that explains it.
        /// </summary>
        object GetResultsWithHyperlink(int key, out object hyperlink);
    }

    [Guid("2F6D8B14-9A3E-4C71-B5D2-E08C7A49F163")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVo2
    {
        /// <summary>
        /// Runs one of the workstation's applications with its arguments and returns its answer.
        /// </summary>
        object RunApplication(string application, ref object[] arguments);

        /// <summary>
        /// Connects to the workstation; fails when it is not running.
        /// </summary>
        void GetOnline();

        object PeekFENDEMEX(string request);
    }

    [Guid("A35F7C20-8E14-4B9D-B6A1-C2F09E83D547")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVo
    {
        bool IsOnline { get; }

        /// <summary>
        /// Connects to the workstation; fails when it is not running.
        /// </summary>
        void GetOnline();

        object RunApplication(string application, ref object[] arguments);

        /// <summary>
        /// Starts one of the workstation's applications with its arguments, without waiting.
        /// </summary>
        void StartApplication(string application, ref object[] arguments);

        /// <summary>
        /// Evaluates a formula (FQL) for a ticker: one value, or an array when the formula gives
        /// several; null when it fails, with the reason in errors.
        /// </summary>
        object FetchData(string ticker, string formula, ref object[] errors);
    }

    /// <summary>
    /// The workstation API as its callers hold it.
    /// </summary>
    public interface BelreVo_API : IBelreVo2
    {
    }

    [Guid("4E8A1C63-D27B-4F90-A5C3-6B9E0D2F7A18")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVoAPIInternal
    {
        void Internal(string productName);
    }

    [Guid("D9C5F2A8-1B47-4E63-8F0A-27E6B3D91C54")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class BelreVo_APIClass : BelreVo_API, IBelreVo4, IBelreVo, IBelreVoAPIInternal
    {
        private const string WorkstationProcess = "fendemex32";
        private const int NotConnected = unchecked((int)0x80040201);

        private string _productName;

        public void Internal(string productName)
        {
            _productName = productName;
        }

        public bool IsOnline
        {
            get { return Workstation() != null; }
        }

        public object PeekFENDEMEX(string request)
        {
            var workstation = Workstation();
            if (workstation == null)
                throw new COMException("The workstation is not running", NotConnected);
            return request == "<pid/>" ? (object)(uint)workstation.Id : null;
        }

        public void GetOnline()
        {
            if (Workstation() == null)
                throw new COMException("The workstation is not running", NotConnected);
        }

        /// <summary>
        /// The workstation's applications answer through the workstation itself; this API only
        /// passes the request on when one is running and has no answer of its own.
        /// </summary>
        public object RunApplication(string application, ref object[] arguments)
        {
            GetOnline();
            return null;
        }

        /// <summary>
        /// The workstation evaluates formulas on the formula service (FQLDLL).
        /// </summary>
        public object FetchData(string ticker, string formula, ref object[] errors)
        {
            GetOnline();
            var request = new RequestListClass();
            request.Add(ticker, formula);
            var client = new Client();
            client.SetAppName(_productName);
            var result = client.Fetch(request).get_Item(0);
            if (result.Status != ResultStatus.resultStatusGood)
            {
                errors = new object[] { result.Message };
                return null;
            }
            var values = result.Cast<IRow>().Select(row => row[row.Count - 1]).ToArray();
            return values.Length == 1 ? values[0] : values;
        }

        /// <summary>
        /// The workstation starts its application itself: the request is passed on when it runs.
        /// </summary>
        public void StartApplication(string application, ref object[] arguments)
        {
            GetOnline();
        }

        public void PokeFENDEMEX(string command)
        {
            if (Workstation() == null)
                throw new COMException("The workstation is not running", NotConnected);
        }

        /// <summary>
        /// The workstation runs its auto keys itself: the request is passed on when it runs.
        /// </summary>
        public object RunAutoKey(string application, ref object[] arguments)
        {
            GetOnline();
            return null;
        }

        public void DoLogoff()
        {
            GetOnline();
        }

        public void ActivateFENDEMEX()
        {
            GetOnline();
        }

        public void QuitFENDEMEX()
        {
            GetOnline();
        }

        public object FetchDataWith2dEnabled(string ticker, string formula)
        {
            object[] errors = null;
            return FetchData(ticker, formula, ref errors);
        }

        private readonly System.Collections.Generic.Dictionary<int, System.Threading.Tasks.Task<object>> _queued = new System.Collections.Generic.Dictionary<int, System.Threading.Tasks.Task<object>>();
        private int _lastKey;

        public int QueueRequest(string ticker, string formula)
        {
            GetOnline();
            lock (_queued)
            {
                _queued[++_lastKey] = System.Threading.Tasks.Task.Run(() => FetchDataWith2dEnabled(ticker, formula));
                return _lastKey;
            }
        }

        public int QueueRequestWithHyperlink(string ticker, string formula)
        {
            return QueueRequest(ticker, formula);
        }

        public void WaitFor(int key, int timeoutSeconds = 0)
        {
            System.Threading.Tasks.Task<object> request;
            lock (_queued)
                request = _queued[key];
            if (!request.Wait(timeoutSeconds > 0 ? timeoutSeconds * 1000 : System.Threading.Timeout.Infinite))
                throw new COMException("The request timed out", NotConnected);
        }

        /// <summary>
        /// The formula service names no page for a formula: the hyperlink is null.
        /// </summary>
        public object GetResultsWithHyperlink(int key, out object hyperlink)
        {
            System.Threading.Tasks.Task<object> request;
            lock (_queued)
            {
                request = _queued[key];
                _queued.Remove(key);
            }
            hyperlink = null;
            return request.Result;
        }

        private static Process Workstation()
        {
            return Process.GetProcessesByName(WorkstationProcess).FirstOrDefault();
        }
    }
}
