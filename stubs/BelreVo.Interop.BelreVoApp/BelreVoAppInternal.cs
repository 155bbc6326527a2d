// Stand-in for the workstation program's internal API (BelreVoApp): the workstation, which hosts
// the components and passes messages between them, is not rebuilt. The components the user may
// open, and their fact search shortcuts, are read from stubs/data/BelreVoApp/components.json;
// the user's settings (currency unit, home exchange, time zone, date format) from settings.json;
// launched components, the messages sent, the identifiers broadcast and the scripts handed to its
// script engine (which runs nothing here) are kept in the process (StandInWorkstation).
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.BelreVoApp
{
    [Guid("4D2B8E61-A37C-4F95-B0E2-6C1D9A5F3E87")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVoAppInternal
    {
        /// <summary>
        /// Opens a component; parameters is a two-column array of names and values.
        /// </summary>
        void LaunchSerializedComponent(string componentId, Array parameters);

        bool HasComponentAccess(string componentId);

        string GetFactSearchShortcut(string componentId);

        /// <summary>
        /// Makes the identifier the current one of the workstation's components.
        /// </summary>
        void BroadcastIdentifier(string identifier);

        /// <summary>
        /// The user's settings in the workstation (stubs/data/BelreVoApp/settings.json).
        /// </summary>
        BritishCurrencies_t BritishCurrencyMode { get; }

        string LocalExchange { get; }

        bool IsUsingLocalTimeZone { get; }

        /// <summary>
        /// The id of the user's time zone (a Windows id).
        /// </summary>
        string TimeZone { get; }

        bool TypeAheadPrimaryOnly { get; }

        /// <summary>
        /// The user's date format: its parts read by name.
        /// </summary>
        IBelreVoAppPreference CurrentDateFormatPreference { get; }
    }

    /// <summary>
    /// The unit British prices are shown in.
    /// </summary>
    public enum BritishCurrencies_t
    {
        gbp,
    }

    /// <summary>
    /// A preference of the workstation's user, whose values are read by name (null: not set).
    /// </summary>
    public interface IBelreVoAppPreference
    {
        object Read(string name);
    }

    [Guid("9A6E3C17-5B84-4D2F-8E09-F1B7C4A2D653")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVoAppInternal3
    {
        /// <summary>
        /// Queues a message (JSON) for the components of this workstation.
        /// </summary>
        void EnqueueLocalMessage(string message);
    }

    [Guid("E7C15A39-2F6B-4E08-9D4C-83A6B0F2E715")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVoAppInternal6
    {
        /// <summary>
        /// Passes a message (JSON) to the workstation's browser components.
        /// </summary>
        void SendBrowserMessage(string message);
    }

    /// <summary>
    /// What the workstation reports of a script it runs for its caller.
    /// </summary>
    public interface IBelreVoAppScriptingClient
    {
        void OnScriptCompleted(int scriptId);

        void OnScriptError(int scriptId, string desc);

        void OnScriptProgress(int scriptId, string msg);
    }

    public interface BelreVoAppInternal : IBelreVoAppInternal
    {
    }

    [Guid("B3F0D6A2-81C5-4E7B-9A34-5E2C7F18D9B0")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class BelreVoAppInternalClass : BelreVoAppInternal, IBelreVoAppInternal3, IBelreVoAppInternal6
    {
        public void LaunchSerializedComponent(string componentId, Array parameters)
        {
            if (!Components().ContainsKey(componentId))
                throw new COMException("No such component: " + componentId, unchecked((int)0x80070057));
            var launch = new Dictionary<string, string>();
            for (var row = 0; row < parameters.GetLength(0); row++)
                launch[(string)parameters.GetValue(row, 0)] = (string)parameters.GetValue(row, 1);
            lock (StandInWorkstation.Launched)
                StandInWorkstation.Launched.Add(new KeyValuePair<string, IDictionary<string, string>>(componentId, launch));
        }

        public bool HasComponentAccess(string componentId)
        {
            return componentId != null && Components().ContainsKey(componentId);
        }

        public string GetFactSearchShortcut(string componentId)
        {
            if (!Components().TryGetValue(componentId, out var component))
                throw new COMException("No such component: " + componentId, unchecked((int)0x80070057));
            return (string)component["shortcut"] ?? string.Empty;
        }

        public void BroadcastIdentifier(string identifier)
        {
            lock (StandInWorkstation.BroadcastIdentifiers)
                StandInWorkstation.BroadcastIdentifiers.Add(identifier);
        }

        public void EnqueueLocalMessage(string message)
        {
            JToken.Parse(message);
            lock (StandInWorkstation.LocalMessages)
                StandInWorkstation.LocalMessages.Add(message);
        }

        public void SendBrowserMessage(string message)
        {
            lock (StandInWorkstation.BrowserMessages)
                StandInWorkstation.BrowserMessages.Add(message);
        }

        /// <summary>
        /// Hands a script (Lua) to the workstation's script engine, which is not rebuilt: the
        /// stand-in keeps the script and its client until it is stopped, and runs nothing.
        /// </summary>
        public uint RunScript(string script, IBelreVoAppScriptingClient client)
        {
            lock (StandInWorkstation.Scripts)
            {
                var id = (uint)StandInWorkstation.Scripts.Count + 1;
                StandInWorkstation.Scripts[id] = new KeyValuePair<string, IBelreVoAppScriptingClient>(script, client);
                return id;
            }
        }

        /// <summary>
        /// Stops a script; its client is told that it was terminated.
        /// </summary>
        public void StopScript(uint scriptId)
        {
            KeyValuePair<string, IBelreVoAppScriptingClient> script;
            lock (StandInWorkstation.Scripts)
            {
                if (!StandInWorkstation.Scripts.TryGetValue(scriptId, out script) || script.Value == null)
                    throw new COMException("No such script: " + scriptId, unchecked((int)0x80070057));
                StandInWorkstation.Scripts[scriptId] = new KeyValuePair<string, IBelreVoAppScriptingClient>(script.Key, null);
            }
            script.Value.OnScriptError((int)scriptId, "Script Execution Terminated");
        }

        public BritishCurrencies_t BritishCurrencyMode => (BritishCurrencies_t)Enum.Parse(typeof(BritishCurrencies_t), (string)Settings()["BritishCurrencyMode"]);

        public string LocalExchange => (string)Settings()["LocalExchange"];

        public bool IsUsingLocalTimeZone => (bool)Settings()["IsUsingLocalTimeZone"];

        public string TimeZone => (string)Settings()["TimeZone"];

        public bool TypeAheadPrimaryOnly => (bool)Settings()["TypeAheadPrimaryOnly"];

        public IBelreVoAppPreference CurrentDateFormatPreference => new Preference((JObject)Settings()["CurrentDateFormatPreference"]);

        private sealed class Preference : IBelreVoAppPreference
        {
            private readonly JObject _values;

            public Preference(JObject values)
            {
                _values = values ?? new JObject();
            }

            public object Read(string name)
            {
                return (_values[name] as JValue)?.Value;
            }
        }

        private static JObject Settings()
        {
            return JObject.Parse(File.ReadAllText(Path.Combine(StandInWorkstation.DataDirectory, "settings.json")));
        }

        private static IDictionary<string, JToken> Components()
        {
            var file = Path.Combine(StandInWorkstation.DataDirectory, "components.json");
            return (JObject)JObject.Parse(File.ReadAllText(file))["components"];
        }
    }

    /// <summary>
    /// What the stand-in workstation was asked to do in this process.
    /// </summary>
    public static class StandInWorkstation
    {
        public static readonly List<KeyValuePair<string, IDictionary<string, string>>> Launched = new List<KeyValuePair<string, IDictionary<string, string>>>();
        public static readonly List<string> LocalMessages = new List<string>();
        public static readonly List<string> BrowserMessages = new List<string>();
        public static readonly List<string> BroadcastIdentifiers = new List<string>();
        /// <summary>
        /// The scripts handed to the workstation by id, with the client of each one still running.
        /// </summary>
        public static readonly Dictionary<uint, KeyValuePair<string, IBelreVoAppScriptingClient>> Scripts = new Dictionary<uint, KeyValuePair<string, IBelreVoAppScriptingClient>>();

        /// <summary>
        /// BELREVO_STUB_DATA names the data folder, else the first stubs/data above the running program.
        /// </summary>
        public static string DataDirectory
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
                return Path.Combine(root ?? string.Empty, "BelreVoApp");
            }
        }
    }
}
