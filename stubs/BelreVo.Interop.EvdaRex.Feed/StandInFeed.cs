// Stand-in for the maker's real-time feed (the FDF of EvdaRex), which this program cannot reach.
// It connects for a signed-in user only (control messages CONNECTED, DISCONNECTED); through the
// workstation (workstation_connect) as the workstation's signed-in user, whatever account its callers
// name (049 "belrevo1", 008 the Windows user's). A subscription to a ticker is answered with the ticker's
// quote as the initial image, computed by the stand-in snapshot service (DFSnapshot) from the
// trades in stubs/data/DataService/ticks; an unknown ticker gets an error message. The feed's
// field map (name and type of each field) is stubs/data/realtime/fieldmap.csv (also when none was
// loaded), or the file given to load_field_map when it has that form.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.DataService;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.EvdaRex.Feed
{
    public class StandInFeed : FDF
    {
        private readonly ConcurrentDictionary<int, string> _subscriptions = new ConcurrentDictionary<int, string>();
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>();
        private Dictionary<int, FieldType> _fieldTypes = new Dictionary<int, FieldType>();
        private RT_LogLevel _logLevel = RT_LogLevel.RT_LOG_NONE;
        private string _logFile;
        private bool _connected;
        private int _lastTag;

        public event _IFDFEvents_OnMessageEventHandler OnMessage;
        public event _IFDFEvents_OnControlEventHandler OnControl;

        public void connect(bool async_connect = false)
        {
            SetConnected(StandInSignIn.IsSignedIn);
        }

        public void workstation_connect(string user, string passwd = "", bool async_connect = false)
        {
            SetConnected(StandInSignIn.IsSignedIn);
        }

        public void disconnect(bool keep_registration = false)
        {
            _subscriptions.Clear();
            SetConnected(false);
        }

        public bool is_connected()
        {
            return _connected;
        }

        private void SetConnected(bool connected)
        {
            _connected = connected;
            OnControl?.Invoke(connected, new StandInMessage(connected ? "CONNECTED" : "DISCONNECTED", new Dictionary<int, string>(), false, string.Empty));
        }

        public int request(string service, string key, bool snapshot_only, string options, out bool is_pending)
        {
            is_pending = false;
            if (!_connected || string.IsNullOrEmpty(key))
            {
                return 0;
            }

            var tag = Interlocked.Increment(ref _lastTag);
            _subscriptions[tag] = key;
            ThreadPool.QueueUserWorkItem(_ => SendInitialImage(tag, key));
            return tag;
        }

        public void cancel(int tag)
        {
            string key;
            _subscriptions.TryRemove(tag, out key);
        }

        private void SendInitialImage(int tag, string key)
        {
            var message = Quote(key);
            if (_subscriptions.ContainsKey(tag))
            {
                OnMessage?.Invoke(tag, message);
            }
        }

        /// <summary>
        /// The ticker's quote from the snapshot service, every field of the field map that it has.
        /// </summary>
        private StandInMessage Quote(string key)
        {
            if (_fieldTypes.Count == 0)
            {
                load_field_map(null);
            }
            var names = Enum.GetNames(typeof(FIDS)).Where(n => _fieldTypes.ContainsKey((int)Enum.Parse(typeof(FIDS), n))).ToList();
            var executor = new Executor();
            var snapshot = executor.CreateRequest("DFSnapshot", string.Empty);
            snapshot.SetParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Ids", key);
            snapshot.SetParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Fields", string.Join(",", names));
            var response = executor.Execute(snapshot);
            if (!response.RequestSucceeded())
            {
                return new StandInMessage(key, new Dictionary<int, string>(), true, response.StatusText);
            }

            var ticker = (JObject)JObject.Parse(response.DataAsString)[key];
            var stale = (string)ticker["Stale"];
            var fields = new Dictionary<int, string>();
            foreach (var field in ((JObject)ticker["Fields"]["RDM"]).Properties().Where(p => (string)p.Value != string.Empty))
            {
                fields[(int)Enum.Parse(typeof(FIDS), field.Name)] = (string)field.Value;
            }
            return new StandInMessage(key, fields, !string.IsNullOrEmpty(stale), stale);
        }

        public void load_field_map(string filename)
        {
            var map = File.Exists(filename) ? filename : Path.Combine(DataDirectory, "realtime", "fieldmap.csv");
            var types = new Dictionary<int, FieldType>();
            foreach (var cells in File.ReadAllLines(map).Skip(1).Select(l => l.Split(',')).Where(c => c.Length == 2))
            {
                FIDS fid;
                FieldType type;
                if (Enum.TryParse(cells[0].Trim(), out fid) && Enum.TryParse(cells[1].Trim(), out type))
                {
                    types[(int)fid] = type;
                }
            }
            _fieldTypes = types;
        }

        public string get_field_name(int fid)
        {
            return Enum.IsDefined(typeof(FIDS), fid) ? ((FIDS)fid).ToString() : string.Empty;
        }

        public FieldType get_field_type(int fid)
        {
            FieldType type;
            return _fieldTypes.TryGetValue(fid, out type) ? type : FieldType.RT_NullType;
        }

        public void load_properties(string uri, bool append = false)
        {
            if (!append)
            {
                _properties.Clear();
            }
            foreach (var cells in File.ReadAllLines(uri).Select(l => l.Split(new[] { '=' }, 2)).Where(c => c.Length == 2))
            {
                _properties[cells[0].Trim()] = cells[1].Trim();
            }
        }

        public string get_property(string name, string def_val = "")
        {
            string value;
            return _properties.TryGetValue(name, out value) ? value : def_val;
        }

        public void set_property(string name, string value)
        {
            _properties[name] = value;
        }

        public void log_open(string file, bool append = false)
        {
            _logFile = file;
            if (!append)
            {
                File.WriteAllText(file, string.Empty);
            }
        }

        public void log_close()
        {
            _logFile = null;
        }

        public RT_LogLevel log_level(RT_LogLevel new_level)
        {
            var previous = _logLevel;
            _logLevel = new_level;
            return previous;
        }

        public void log(RT_LogLevel severity, string msg)
        {
            if (_logFile != null && severity >= _logLevel)
            {
                File.AppendAllText(_logFile, severity + " " + msg + Environment.NewLine);
            }
        }

        public RT_Message get_services()
        {
            return new StandInMessage("FDS1", new Dictionary<int, string>(), false, string.Empty);
        }

        /// <summary>
        /// BELREVO_STUB_DATA names the data folder, else the first stubs/data above the running program.
        /// </summary>
        private static string DataDirectory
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
                return root ?? string.Empty;
            }
        }
    }

    /// <summary>
    /// The initial image of a subscription: its fields, or the reason it is stale.
    /// </summary>
    internal class StandInMessage : RT_Message
    {
        private readonly List<KeyValuePair<int, string>> _fields;

        public StandInMessage(string key, IDictionary<int, string> fields, bool stale, string staleReason)
        {
            this.key = key;
            _fields = fields.ToList();
            this.stale = stale;
            error = stale;
            stale_reason = staleReason ?? string.Empty;
            error_description = stale_reason;
            errno = stale ? rt_errno.RT_E_NOT_FOUND : rt_errno.RT_NO_ERROR;
        }

        public string key { get; }
        public string permissions => string.Empty;
        public string stale_reason { get; }
        public string error_description { get; }
        public rt_errno errno { get; }
        public bool initial => true;
        public bool update => false;
        public bool stale { get; }
        public bool error { get; }
        public bool closed => false;
        public bool complete => true;
        public int count => _fields.Count;
        public bool empty => _fields.Count == 0;

        public string get(int fid)
        {
            return _fields.Where(f => f.Key == fid).Select(f => f.Value).FirstOrDefault() ?? string.Empty;
        }

        public string get_by_idx(int idx, out int fid)
        {
            if (idx < 0 || idx >= _fields.Count)
            {
                fid = 0;
                return string.Empty;
            }
            fid = _fields[idx].Key;
            return _fields[idx].Value;
        }

        public bool exists(int fid)
        {
            return _fields.Any(f => f.Key == fid);
        }

        public string to_string()
        {
            return key + ": " + string.Join(", ", _fields.Select(f => get_field_name(f.Key) + "=" + f.Value));
        }

        private static string get_field_name(int fid)
        {
            return ((FIDS)fid).ToString();
        }
    }
}
