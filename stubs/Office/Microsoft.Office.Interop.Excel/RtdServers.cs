// Stands in for Office (Excel): the RTD worksheet function. A cell whose formula is
// =RTD("progid","server","topic",...) is connected to the real-time data server of that ProgId, as
// Excel does: the server is made and started once (ServerStart, with Excel's callback), the cell
// takes the topic's first value (ConnectData); when the server calls UpdateNotify, Excel asks for
// the changed topics (RefreshData) and writes their values into their cells. A cell given another
// formula or value is disconnected (DisconnectData); Quit terminates the servers. A server that
// cannot be made or does not start gives #N/A.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    internal sealed class RtdServers : IRTDUpdateEvent
    {
        private static readonly Regex RtdFormula = new Regex(@"^=RTD\((.*)\)$", RegexOptions.IgnoreCase);
        internal static readonly Regex Argument = new Regex(@"\s*(?:""((?:[^""]|"""")*)""|([^,]*))\s*(?:,|$)");

        private readonly Dictionary<string, IRtdServer> _servers = new Dictionary<string, IRtdServer>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<int, Tuple<IRtdServer, WorksheetClass, int, int>> _topics = new Dictionary<int, Tuple<IRtdServer, WorksheetClass, int, int>>();
        private int _lastTopic;

        /// <summary>After a cell was entered: connects it when its formula is =RTD(...), and disconnects what it held.</summary>
        public void Entered(WorksheetClass sheet, int row, int column)
        {
            foreach (var held in _topics.Where(t => t.Value.Item2 == sheet && t.Value.Item3 == row && t.Value.Item4 == column).ToList())
            {
                _topics.Remove(held.Key);
                held.Value.Item1.DisconnectData(held.Key);
            }

            var cell = sheet.WritableCell(row, column);
            var match = cell.Formula == null ? null : RtdFormula.Match(cell.Formula);
            if (match == null || !match.Success)
                return;
            var arguments = Argument.Matches(match.Groups[1].Value).Cast<Match>().Where(m => m.Length > 0)
                .Select(m => m.Groups[1].Success ? m.Groups[1].Value.Replace("\"\"", "\"") : m.Groups[2].Value).ToArray();
            var server = arguments.Length > 2 ? Server(arguments[0]) : null;
            if (server == null)
            {
                cell.Constant = new ErrorWrapper(Calculation.ErrorNA);
                return;
            }

            var topic = ++_lastTopic;
            _topics[topic] = Tuple.Create(server, sheet, row, column);
            Array strings = arguments.Skip(2).ToArray();
            bool getNewValues = true;
            cell.Constant = server.ConnectData(topic, ref strings, ref getNewValues);
        }

        public void UpdateNotify()
        {
            foreach (var server in _servers.Values.Where(s => s != null).ToList())
            {
                int count = 0;
                var updates = server.RefreshData(ref count);
                for (int i = 0; i < count; i++)
                {
                    Tuple<IRtdServer, WorksheetClass, int, int> topic;
                    if (_topics.TryGetValue(Convert.ToInt32(updates.GetValue(0, i)), out topic))
                        topic.Item2.WritableCell(topic.Item3, topic.Item4).Constant = updates.GetValue(1, i);
                }
            }
        }

        public void Quit()
        {
            foreach (var server in _servers.Values.Where(s => s != null))
                server.ServerTerminate();
            _servers.Clear();
            _topics.Clear();
        }

        /// <summary>The started server of the ProgId; null when none could be made or it did not start.</summary>
        private IRtdServer Server(string progId)
        {
            IRtdServer server;
            if (!_servers.TryGetValue(progId, out server))
            {
                server = Create(progId);
                if (server != null && server.ServerStart(this) < 1)
                    server = null;
                _servers[progId] = server;
            }
            return server;
        }

        /// <summary>
        /// The server class of the ProgId (its [ProgId], else its full name), from the loaded
        /// assemblies or the assembly the ProgId's first part names, as COM finds a registered class.
        /// </summary>
        private static IRtdServer Create(string progId)
        {
            var assemblies = AppDomain.CurrentDomain.GetAssemblies().ToList();
            try
            {
                assemblies.Add(Assembly.Load(progId.Substring(0, Math.Max(0, progId.LastIndexOf('.')))));
            }
            catch (Exception)
            {
            }
            foreach (var assembly in assemblies)
            {
                Type[] types;
                try
                {
                    types = assembly.GetTypes();
                }
                catch (ReflectionTypeLoadException e)
                {
                    types = e.Types.Where(t => t != null).ToArray();
                }
                var type = types.FirstOrDefault(t => IsServer(t, progId));
                if (type != null)
                    return (IRtdServer)Activator.CreateInstance(type);
            }
            return null;
        }

        /// <summary>A class that cannot be loaded here (one of a framework Mono lacks) is none.</summary>
        private static bool IsServer(Type type, string progId)
        {
            try
            {
                return (string.Equals(type.FullName, progId, StringComparison.OrdinalIgnoreCase) ||
                        string.Equals(type.GetCustomAttribute<ProgIdAttribute>()?.Value, progId, StringComparison.OrdinalIgnoreCase)) &&
                       typeof(IRtdServer).IsAssignableFrom(type) && !type.IsInterface && !type.IsAbstract;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
