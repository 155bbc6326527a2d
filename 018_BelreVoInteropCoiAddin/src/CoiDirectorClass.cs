// The program's COI director, the native part that the add-in creates and that ICoiDirector,
// ICoiDirectorInternal, ICoiDirectorBatcher and ICoiDirectorOffice12DynamicMenuing describe; written
// from their callers. It loads the COI components registered for the Office application under
// HookKeys, and routes each event to the component that the action map (031) names for its ActionID.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Office.MenuResource;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Interop.CoiAddin
{
    /// <summary>
    /// One director runs in an Office process: the add-in's instance and every instance created from
    /// the ProgId "BelreVo.CoiDirector" speak for the same connected session.
    /// </summary>
    [ComVisible(true), Guid("D2E597AB-FB2A-4826-B8EB-D26F5153F07F"), ProgId("BelreVo.CoiDirector")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CoiDirectorClass : ICoiDirector, ICoiDirectorInternal, ICoiDirectorBatcher, ICoiDirectorOffice12DynamicMenuing
    {
        /// <summary>
        /// Under this key of the program's settings (HKEY_CURRENT_USER, else HKEY_LOCAL_MACHINE,
        /// \Software\BelreVo), one subkey per Office application (Excel, PowerPoint, Word, Outlook)
        /// holds one subkey per component's ProgId, whose "Assembly" value names the assembly that
        /// holds the component's class.
        /// </summary>
        public const string HookKeysPath = @"COI\HookKeys";

        /// <summary>
        /// The moments at which the director itself raises the actions whose "raise" attribute in the
        /// action map names them.
        /// </summary>
        internal const string RaiseOnConnect = "Connect", RaiseOnStartupComplete = "StartupComplete", RaiseOnDisconnect = "Disconnect";

        private static Session _session;

        private sealed class Session
        {
            public CoiContextClass Context;
            public OfficeAddinClass Addin;
            public string Application;
            public readonly Dictionary<string, ICoiComponent> Components = new Dictionary<string, ICoiComponent>(StringComparer.OrdinalIgnoreCase);
            public readonly Dictionary<string, string> Routes = new Dictionary<string, string>();
            public readonly List<KeyValuePair<string, string>> Raised = new List<KeyValuePair<string, string>>();
            public readonly Dictionary<string, object> Settings = new Dictionary<string, object>();
            public readonly Queue<ICoiEvent> Submitted = new Queue<ICoiEvent>();
            public long? ExpiresIn, WarnIn;
            public int Busy;
        }

        /// <summary>
        /// The short name of the connected application, as HookKeys and the ribbon name it.
        /// </summary>
        internal static string Application => _session?.Application;

        #region ICoiDirector

        public void Connect(object pApp, object pCoiAddin)
        {
            var context = new CoiContextClass(pApp);
            var session = new Session
            {
                Context = context,
                Addin = pCoiAddin as OfficeAddinClass,
                Application = context.IsExcel ? "Excel" : context.IsPowerPoint ? "PowerPoint" : context.IsWord ? "Word" : context.IsOutlook ? "Outlook" : context.AppName
            };
            _session = session;
            Log.Info("COI director connecting to " + context.AppName + " " + context.AppVersion);

            ReadActionMap(session, new OfficeMenuResourceManagerWrapper().GetOfficeActionMapXml());
            LoadComponents(session);
            Raise(session, RaiseOnConnect);
        }

        public void OnStartupComplete()
        {
            Raise(_session, RaiseOnStartupComplete);
        }

        public void Disconnect()
        {
            var session = _session;
            Raise(session, RaiseOnDisconnect);
            if (_session == session)
            {
                _session = null;
            }
        }

        /// <summary>
        /// Forgets the components of a session that ended in a crash, without sending them anything.
        /// </summary>
        public void PostCrashCleanUp()
        {
            Log.Warn("COI director cleaning up after a crash");
            _session = null;
        }

        #endregion

        #region ICoiDirectorInternal

        public CoiContext Context => _session?.Context;

        public void PostCoiEvent(ICoiEvent coiEvent)
        {
            Post(_session, coiEvent);
        }

        public bool PostEventIfComponentLoaded(ICoiEvent coiEvent)
        {
            return Post(_session, coiEvent);
        }

        public void SetSetting(string name, object value)
        {
            var session = _session;
            if (session == null)
            {
                Log.Warn("COI setting " + name + " set while no director is connected");
                return;
            }
            session.Settings[name] = value;
        }

        public object GetSetting(string name)
        {
            object value = null;
            _session?.Settings.TryGetValue(name, out value);
            return value;
        }

        public int GetActiveWindow()
        {
            // Excel's application gives its window as Hwnd, PowerPoint's as HWND; the others give none.
            var application = _session?.Context.Application;
            var hwnd = application?.GetType().GetProperty("Hwnd", BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            return hwnd == null ? 0 : Convert.ToInt32(hwnd.GetValue(application));
        }

        #endregion

        public void SubmitEvent(ICoiEvent coiEvent)
        {
            var session = _session;
            if (session == null)
            {
                Log.Warn("COI event " + coiEvent?.ActionID + " submitted while no director is connected");
                return;
            }
            session.Submitted.Enqueue(coiEvent);
            RunSubmitted(session);
        }

        public void InvalidateControl(string controlId)
        {
            _session?.Addin?.InvalidateControl(controlId);
        }

        /// <summary>
        /// Reads which component handles each ActionID, which actions the director raises itself,
        /// and until when the map may be used (ExpiresIn and WarnIn, in seconds since 1970, as 031's
        /// licence pruning writes them).
        /// </summary>
        private static void ReadActionMap(Session session, string actionMapXml)
        {
            if (string.IsNullOrEmpty(actionMapXml))
            {
                Log.Error("The COI action map is empty: no action will reach a component");
                return;
            }
            var map = XDocument.Parse(actionMapXml).Root;
            session.ExpiresIn = (long?)map.Attribute("ExpiresIn");
            session.WarnIn = (long?)map.Attribute("WarnIn");
            foreach (var component in map.Descendants("component"))
            {
                var progId = (string)component.Attribute("progId");
                foreach (var action in component.Elements("action"))
                {
                    var actionId = (string)action.Attribute("id");
                    session.Routes[actionId] = progId;
                    var raise = (string)action.Attribute("raise");
                    if (raise != null)
                    {
                        session.Raised.Add(new KeyValuePair<string, string>(raise, actionId));
                    }
                }
            }
        }

        private void LoadComponents(Session session)
        {
            var hookKeys = HookKeysPath + "\\" + session.Application;
            var progIds = (string[])Setting(hookKeys, settings => settings.getSubKeyNames());
            if (progIds.Length == 0)
            {
                Log.Warn("No COI component is registered for " + session.Application);
            }
            foreach (var progId in progIds.OrderBy(name => name, StringComparer.OrdinalIgnoreCase))
            {
                try
                {
                    var assemblyName = (string)Setting(hookKeys + "\\" + progId, settings =>
                    {
                        string value;
                        settings.getStringValue("Assembly", out value, (int)eExpandType.XPT_None);
                        return value;
                    });
                    var component = (ICoiComponent)Activator.CreateInstance(FindProgId(assemblyName, progId));
                    session.Components[progId] = component;
                    component.CoiDirectorInternal = this;
                    Log.Info("Loaded COI component " + progId);
                }
                catch (Exception e)
                {
                    Log.Error("Unable to load COI component " + progId, e);
                }
            }
        }

        private static object Setting(string path, Func<IFDSSettings, object> read)
        {
            IFDSSettings settings = new FDSSettingsClass();
            try
            {
                settings.open(path, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                return read(settings);
            }
            finally
            {
                settings.close();
            }
        }

        /// <summary>
        /// The class of the assembly that carries the ProgId, as COM finds a registered class.
        /// </summary>
        private static Type FindProgId(string assemblyName, string progId)
        {
            Type[] types;
            try
            {
                types = Assembly.Load(assemblyName).GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                types = e.Types;
            }
            var type = types.FirstOrDefault(t => t != null &&
                string.Equals((System.Attribute.GetCustomAttribute(t, typeof(ProgIdAttribute)) as ProgIdAttribute)?.Value, progId, StringComparison.OrdinalIgnoreCase));
            return type ?? throw new TypeLoadException("No class of " + assemblyName + " has the ProgId " + progId);
        }

        private static void Raise(Session session, string moment)
        {
            if (session == null)
            {
                return;
            }
            foreach (var raised in session.Raised.Where(r => r.Key == moment).ToList())
            {
                if (session.Components.ContainsKey(session.Routes[raised.Value]))
                {
                    Post(session, new CoiEventImplClass { ActionID = raised.Value });
                }
            }
        }

        private static bool Post(Session session, ICoiEvent coiEvent)
        {
            var posted = Dispatch(session, coiEvent);
            RunSubmitted(session);
            return posted;
        }

        /// <summary>
        /// Submitted events run in order, once no event is being handled.
        /// </summary>
        private static void RunSubmitted(Session session)
        {
            while (session != null && session.Busy == 0 && session.Submitted.Count > 0)
            {
                Dispatch(session, session.Submitted.Dequeue());
            }
        }

        /// <summary>
        /// Hands the event to the loaded component that the action map names for its ActionID; false
        /// when there is none, or when the action map's licence has expired.
        /// </summary>
        private static bool Dispatch(Session session, ICoiEvent coiEvent)
        {
            var actionId = coiEvent?.ActionID;
            string progId;
            ICoiComponent component;
            if (session == null)
            {
                Log.Warn("COI event " + actionId + " posted while no director is connected");
                return false;
            }
            if (actionId == null || !session.Routes.TryGetValue(actionId, out progId))
            {
                Log.Warn("No COI component handles " + actionId);
                return false;
            }
            var now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            if (now >= session.ExpiresIn)
            {
                Log.Error("The licence of the COI action map has expired: " + actionId + " is refused");
                return false;
            }
            if (now >= session.WarnIn)
            {
                Log.Warn("The licence of the COI action map expires soon");
            }
            if (!session.Components.TryGetValue(progId, out component))
            {
                Log.Warn("COI component " + progId + " that handles " + actionId + " is not loaded in " + session.Application);
                return false;
            }

            session.Busy++;
            try
            {
                component.ProcessCommand(coiEvent);
            }
            catch (Exception e)
            {
                Log.Error("COI component " + progId + " failed on " + actionId, e);
            }
            finally
            {
                session.Busy--;
            }
            return true;
        }
    }
}
