// Stand-in for the workstation program's internal API (BelreVoApp): the workstation, which hosts
// the components and passes messages between them, is not rebuilt. The components the user may
// open, and their fact search shortcuts, are read from stubs/data/BelreVoApp/components.json;
// launched components and the messages sent are kept in the process (StandInWorkstation).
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
                return Path.Combine(root ?? string.Empty, "BelreVoApp");
            }
        }
    }
}
