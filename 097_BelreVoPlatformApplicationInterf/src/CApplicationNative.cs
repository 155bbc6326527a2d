/*
 * The COM-facing adapter the native host calls to drive a managed ComponentApplication. Host calls
 * are forwarded to the managed object, most through WithErrorLogging, which logs and rethrows so
 * the exception still reaches the interop layer. Native data is converted on the way in: IArgsMap
 * values are wrapped in ApplicationState or copied into ArgsMap, property ids become named Set
 * calls or HostApplicationSettings fields, and shortcut XML becomes Shortcut trees. IsDirty and
 * Zoom are PreserveSig and report failures as HRESULTs. The constructor installs a HostHook on the
 * application, and SetController later gives that hook its controller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Interop = BelreVo.Interop.MelsaTor;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.Platform.ApplicationInterface
{

    [ClassInterface(ClassInterfaceType.None)]
    internal class CApplicationNative : IApplicationNative
    {
        private ComponentApplication m_managedObject;
        private ApplicationState m_appState;
        private HostHook m_hostHook;

        /// <summary>
        /// The HostHook is attached to the application here, so it can reach the event sink from
        /// the start; SetController later goes through the same hook.
        /// </summary>
        public CApplicationNative(ComponentApplication app, IEventSinkNative evtSink)
        {
            m_managedObject = app;
            m_hostHook = new HostHook(app, evtSink);
            app.HostHook = m_hostHook;
        }

        /// <summary>
        /// Ignores the message and returns a new empty object.
        /// </summary>
        public object Poke(string msg)
        {
            return new object();
        }

        public void Action(string action, string payload)
        {
            WithErrorLogging(() => { m_managedObject.Action(action, payload); }, $"Exception occured when executing {action} action");
        }

        /// <summary>
        /// Replaces ActiveSymbols with an array holding only this symbol.
        /// </summary>
        public void UpdateSymbol(string symbol)
        {
            WithErrorLogging(() => {                 
                var updatedSymbols = new[] { symbol };
                m_managedObject.Set("ActiveSymbols", updatedSymbols);
            }, "Exception occured when attempting to add a symbol to the currently active symbols");
        }

        /// <summary>
        /// Every element must be an IArgsMap. Otherwise Cast throws InvalidCastException, which is
        /// logged and rethrown; a null array makes Cast throw ArgumentNullException.
        /// </summary>
        public void SetActivePortfolios(object[] argsMapArray)
        {
            WithErrorLogging(() => {
                IArgsMap[] allArgsMaps = argsMapArray.Cast<IArgsMap>().ToArray();
                PortfolioProperties[] portfolioProperties = new PortfolioProperties[allArgsMaps.Length];

                for (int i = 0; i < allArgsMaps.Length; i++)
                {
                    portfolioProperties[i] = new PortfolioProperties(allArgsMaps[i]);
                }

                m_managedObject.Set("ActivePortfolios", portfolioProperties);
            }, "Exception occured when attempting to set the currently active portfolios" );
        }

        /// <summary>
        /// Closing handlers may set Cancel, so this returns true unless one did. Errors are logged
        /// here directly, because a result is needed, then rethrown.
        /// </summary>
        public bool CanClose(bool hostSavePending)
        {
            var e = new ClosingEventArgs(hostSavePending);
            try
            {
                m_managedObject.OnClosing(e);
            }
            catch (Exception exc)
            {
                ComponentApplication.Log.Error("Exception occured when attempting to determine if the current application can close", exc);
                throw;
            }

            return !e.Cancel;
        }

        /// <summary>
        /// A null array throws ArgumentException without being logged.
        /// </summary>
        public void UpdateSymbols(string[] symbols)
        {
            if (symbols != null)
            {
                WithErrorLogging(() =>
                {
                    m_managedObject.Set("ActiveSymbols", symbols);
                }, "Exception occured when attempting to set the currently active symbols");
            }
            else
            {
                throw new ArgumentException();
            }
        }

        /// <summary>
        /// Keeps the wrapper in m_appState. The wrapper refers to the host's map rather than
        /// copying it.
        /// </summary>
        public void SetPropertyBag(IArgsMap props)
        {
            WithErrorLogging(() => {
                m_appState = new ApplicationState(props);
                m_managedObject.InitializeState(m_appState); 
            }, "Exception occured when attempting to set the application's state");
        }

        public void Save()
        {
            WithErrorLogging(() => { m_managedObject.DoSave(); }, "Exception occured when attempting to save");
        }

        /// <summary>
        /// Each property id expects its own value type. A mismatch throws InvalidCastException,
        /// which is logged with the id and value and rethrown; HEIGHT, WIDTH, BROADCAST_MENU_ITEMS
        /// and any unlisted id do nothing.
        /// </summary>
        public void SetProperty(ComponentProperties_t prop, object val)
        {
            WithErrorLogging(() => {
                switch (prop)
                {
                case ComponentProperties_t.TOOLBAR_VISIBILITY:
                case ComponentProperties_t.SCROLLBAR_VISIBILITY:
                    // Both visibility ids share one bool cast and pick the setting name by id.
                    var toolbarVisibileProperty = (bool) val;
                    if (prop == ComponentProperties_t.SCROLLBAR_VISIBILITY)
                    {
                        m_managedObject.Set("ScrollbarVisible",toolbarVisibileProperty );
                    }
                    else
                    {
                        m_managedObject.Set("ToolbarVisible", toolbarVisibileProperty);
                    }
                    break;

                case ComponentProperties_t.TITLEBAR_NAME:
                    // A non-string title is skipped without error.
                    if (val is string)
                        m_managedObject.Set("Title", (string)val);
                    break;

                case ComponentProperties_t.HOME_EXCHANGE:
                    m_managedObject.HostApplicationSettings.HomeExchange = (string)val;
                    break;

                case ComponentProperties_t.BRITISH_CURRENCY_USE_PENCE:
                    // true selects Pence, false selects Pounds.
                    var isCurrencyBriitishUnit =(bool)val ;
                    m_managedObject.HostApplicationSettings.BritishCurrencyUnit =
                        isCurrencyBriitishUnit ? BritishCurrencyUnit.Pence : BritishCurrencyUnit.Pounds;
                    break;

                case ComponentProperties_t.TIME_ZONE:
                    m_managedObject.HostApplicationSettings.SetTimeZoneFromId((string)val);
                    break;

                case ComponentProperties_t.USE_LOCAL_TIME_ZONE:
                    var isUsingHomeTimeZone = (bool) val;
                    m_managedObject.HostApplicationSettings.UsingLocalTimeZone = isUsingHomeTimeZone;
                    break;

                case ComponentProperties_t.USE_EXCHANGE_TIME:
                    var isUsingExchangeTime = (bool) val;
                    m_managedObject.HostApplicationSettings.UsingExchangeTime = isUsingExchangeTime;
                    break;

                case ComponentProperties_t.UP_COLOR:
                case ComponentProperties_t.DOWN_COLOR:
                case ComponentProperties_t.FLASH_UPTICK_COLOR:
                case ComponentProperties_t.FLASH_DOWNTICK_COLOR:
                    // The int is passed unchanged to SetColorPropertyFromWin32.
                    int color = (int)val;
                    HostApplicationSettings.ColorProperty colorProperty;
                    switch (prop)
                    {
                        case ComponentProperties_t.UP_COLOR:
                            colorProperty = HostApplicationSettings.ColorProperty.Up;
                            break;
                        case ComponentProperties_t.DOWN_COLOR:
                            colorProperty = HostApplicationSettings.ColorProperty.Down;
                            break;
                        case ComponentProperties_t.FLASH_UPTICK_COLOR:
                            colorProperty = HostApplicationSettings.ColorProperty.FlashUptick;
                            break;
                        // Only FLASH_DOWNTICK_COLOR can reach this branch, given the outer case
                        // labels.
                        default:
                            colorProperty = HostApplicationSettings.ColorProperty.FlashDowntick;
                            break;
                    }
                    m_managedObject.HostApplicationSettings.SetColorPropertyFromWin32(colorProperty, color);
                    break;

                case ComponentProperties_t.MAIN_FRAME_HANDLE:
                    // The handle arrives as an int and becomes an IntPtr. If IsWindow rejects it,
                    // the previous ApplicationHwnd is kept.
                    int appHwndInt = (int)val;
                    var appHwnd = new IntPtr(appHwndInt);
                    if (User32.IsWindow(appHwnd))
                    {
                        m_managedObject.ApplicationHwnd = appHwnd;
                    }
                    break;

                case ComponentProperties_t.PLUGINAPP_FRAME_HANDLE:
                    int pluginAppHwndInt = (int)val;
                    var pluginWindowHwnd = new IntPtr(pluginAppHwndInt);
                    if (User32.IsWindow(pluginWindowHwnd))
                    {
                        m_managedObject.PluginAppHwnd = pluginWindowHwnd;
                        break;
                    }

                    // Unlike the main frame, an invalid plugin frame handle clears the stored
                    // handle to IntPtr.Zero.
                    m_managedObject.PluginAppHwnd = IntPtr.Zero;
                    break;

                case ComponentProperties_t.TA_PRIMARY_IDENTIFIERS_ONLY:
                    var v = (bool) val;
                    m_managedObject.HostApplicationSettings.TypeAheadPrimaryOnly = v;
                    break;

                case ComponentProperties_t.DATE_FORMAT:
                    // Copies the host map, then reads five required keys through the ArgsMap
                    // indexer. A missing key throws KeyNotFoundException, and a non-string value
                    // throws InvalidCastException.
                    var dateFormatDictionary = new ArgsMap((IArgsMap) val);
                    m_managedObject.HostApplicationSettings.DateFormat = new HostDateFormatInfo(
                                                                                (string) dateFormatDictionary["Name"],
                                                                                (string) dateFormatDictionary["FormatString"],
                                                                                (string) dateFormatDictionary["ChartFormatString"],
                                                                                (string) dateFormatDictionary["ChartAxisString"],
                                                                                (string) dateFormatDictionary["DotNetFormatString"]);
                    break;

                case ComponentProperties_t.LOCKED_STATE:
                    var isLocked =(bool) val;
                    m_managedObject.IsLocked = isLocked;
                    break;

                case ComponentProperties_t.NAVIGATION_MATCH_ALL:
                    m_managedObject.Set("ShouldNavigationMatchAllProperties", (bool) val);
                    break;
                case ComponentProperties_t.NAVIGATION_ENABLED:
                    m_managedObject.Set("IsNavigationEnabled", (bool) val);
                    break;
                case ComponentProperties_t.BROADCAST_MODE:
                    m_managedObject.Set("BroadcastMode", MapBroadcastMode((ComponentBroadcastMode_t) val));
                    break;
                case ComponentProperties_t.ACTIVE_CHANNELS:
                    var broadcastChannelArgsMap = new ArgsMap((IArgsMap) val);

                    // A missing Channels key throws. A null or non-array value gives an empty
                    // list.
                    var selectedBroadcastChannels = broadcastChannelArgsMap["Channels"] as Array;

                    // Cast is deferred, so a non-string element throws only when the channel list
                    // is enumerated, not inside this call.
                    m_managedObject.Set("SelectedBroadcastChannels", selectedBroadcastChannels != null? selectedBroadcastChannels.Cast<string>() : new List<string>());
                    break;
                case ComponentProperties_t.CHANNEL_AUDIT:
                    m_managedObject.Set("IsChannelAuditTurnedOn",(bool) val);
                    break;
                case ComponentProperties_t.SHORTCUTS:
                    // Malformed XML throws from Parse. If the root is not Shortcuts, nothing is
                    // set.
                    XDocument document = XDocument.Parse((string)val);
                    var shortcutsElement = document.Element("Shortcuts");

                    if (shortcutsElement != null)
                    {
                        // Keeps only Shortcut elements that have both Caption and Type, then
                        // converts them recursively.
                        m_managedObject.Set("Shortcuts", shortcutsElement.Elements("Shortcut").Where(IsValidShortcut).Select(ConvertToShortcut).ToList());
                    }
                    break;
                case ComponentProperties_t.PORTFOLIO_BROADCAST_MODE:
                    m_managedObject.Set("PortfolioBroadcastMode", MapBroadcastMode((ComponentBroadcastMode_t) val));
                    break;

                // These ids are accepted and deliberately ignored.
                case ComponentProperties_t.HEIGHT:
                case ComponentProperties_t.WIDTH:
                case ComponentProperties_t.BROADCAST_MENU_ITEMS:
                    break;
                }
            }, $"Exception occured when attempting to set the property {prop} to value {val ?? string.Empty}");
        }

        /// <summary>
        /// Returns S_OK when dirty and S_FALSE when clean. Any exception is turned into an HRESULT
        /// without being logged.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        public int IsDirty()
        {
            try
            {
                if (m_managedObject.ApplicationDirty)
                {
                    return ManagedHResult.S_OK;                    
                }
                else
                {
                    return ManagedHResult.S_FALSE;
                }
            }
            catch (Exception e)
            {
                return Marshal.GetHRForException(e);
            }
        }

        public void Print()
        {
            WithErrorLogging(() => { m_managedObject.Print(); }, "Exception occured when attempting to print");
        }

        public void Download()
        {
            WithErrorLogging(() => { m_managedObject.Download(); }, "Exception occured when attempting to perform the download command");
        }

        /// <summary>
        /// The three known actions return S_OK and any other returns S_FALSE. An exception is
        /// logged by WithErrorLogging, then caught here and returned as an HRESULT.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        public int Zoom(ZoomAction_t action)
        {
            try
            {
                switch (action)
                {
                    case ZoomAction_t.ZA_ZOOMIN:
                        WithErrorLogging(() => { m_managedObject.ZoomIn(); }, "Exception occured when attempting to zoom in");                        
                        return ManagedHResult.S_OK;

                    case ZoomAction_t.ZA_ZOOMOUT:
                        WithErrorLogging(() => { m_managedObject.ZoomOut(); }, "Exception occured when attempting to zoom out");
                        return ManagedHResult.S_OK;

                    case ZoomAction_t.ZA_ZOOMRESET:
                        WithErrorLogging(() => { m_managedObject.ZoomReset(); }, "Exception occured when attempting to reset zoom");
                        return ManagedHResult.S_OK;

                    default:
                        return ManagedHResult.S_FALSE;
                }
            }
            catch (Exception e)
            {
                return Marshal.GetHRForException(e);
            }
        }

        public void RefreshData()
        {
            WithErrorLogging(() => { m_managedObject.RefreshData(); }, "Exception occured when attempting to refresh data");
        }

        /// <summary>
        /// A fresh wrapper is built per call and not stored, unlike SetPropertyBag.
        /// </summary>
        public void UpdateProperties(IArgsMap args)
        {
            WithErrorLogging(() => {
                var frameworkArgs = new ApplicationState(args);
                m_managedObject.DoUpdateState(frameworkArgs);
            }, "Exception occured when attempting to update state");
        }

        /// <summary>
        /// This method and the next two do not log, so exceptions pass straight to the interop
        /// layer.
        /// </summary>
        public string[] EnumScriptActions()
        {
            return m_managedObject.SupportedScriptActions.ToArray();
        }

        public void RunScriptAction(string actionType, IArgsMap args, string ticker, string file)
        {
            m_managedObject.RunScriptAction(actionType, new ApplicationState(args), ticker, file);
        }

        public void OnExportToScript(IArgsMap args)
        {
            var frameworkArgs = new ApplicationState( args);
            m_managedObject.PrepareScript(frameworkArgs);
        }

        public void SetController(IMelsaTorController controller)
        {
            m_hostHook.SetController(controller);
        }

        public void OpenOptionsDialog()
        {
            WithErrorLogging(() => { m_managedObject.OpenOptionsDialog(); }, "Exception occured when attempting to open options dialog");
        }

        public void OpenSelectedDocument()
        {
            WithErrorLogging(() => { m_managedObject.OpenSelectedDocument(); }, "Exception occured when attempting to open selected document");
        }

        public virtual void SetFocusOnIdentifierWidget()
        {
            WithErrorLogging(() => { m_managedObject.SetFocusOnIdentifierWidget(); }, "Exception occured when setting focus on id widget");
        }

        #region Helper Methods

        /// <summary>
        /// Any unrecognised host mode maps to Off.
        /// </summary>
        private BroadcastMode MapBroadcastMode(ComponentBroadcastMode_t broadcastMode)
        {
            switch (broadcastMode)
            {
                case ComponentBroadcastMode_t.RECV:
                    return BroadcastMode.Receive;
                case ComponentBroadcastMode_t.SEND:
                    return BroadcastMode.Send;
                case ComponentBroadcastMode_t.SEND_AND_RECV:
                    return BroadcastMode.SendAndReceive;
                default:
                    return BroadcastMode.Off;
            }
        }

        /// <summary>
        /// The bare throw keeps the original stack trace after logging.
        /// </summary>
        private void WithErrorLogging(Action action, string errorMessage)
        {
            try
            {
                action();
            }
            catch (Exception exc)
            {
                ComponentApplication.Log.Error($"{errorMessage}\n", exc);
                throw;
            }
        }

        #endregion

        #region IDisposable Impl

        public void Dispose()
        {
            WithErrorLogging(() => { ((IDisposable)m_managedObject).Dispose(); }, "Exception occured when disposing application");
        }

        #endregion

        public void OnScreenPositionChanging()
        {
            WithErrorLogging(() => { m_managedObject.OnScreenPositionChanging(); }, "Exception occured when trying to handle screen position changing");
        }

        /// <summary>
        /// A shortcut counts only with both Caption and Type elements; other children are ignored.
        /// </summary>
        private bool IsValidShortcut(XElement arg)
        {
            return arg.Element("Caption") != null && arg.Element("Type") != null;
        }

        /// <summary>
        /// Missing IconText or ComponentName become null. Children come from the nested Child
        /// element and are filtered and converted recursively; the Select is deferred, so child
        /// conversion runs when the children are enumerated.
        /// </summary>
        private Shortcut ConvertToShortcut(XElement arg)
        {
            var componentNameElement = arg.Element("ComponentName");
            var childElement = arg.Element("Child");
            var iconTextElement = arg.Element("IconText");
            string caption = arg.Element("Caption").Value;
            ShortcutType type = GetShortcutType(arg);
            string iconText = iconTextElement == null? null : iconTextElement.Value;
            string componentName = componentNameElement == null ? null : componentNameElement.Value;

            IEnumerable<Shortcut> children = childElement == null ? new List<Shortcut>() : childElement.Elements("Shortcut").Where(IsValidShortcut).Select(ConvertToShortcut);

            return new Shortcut(caption, type, iconText, componentName, children);
        }

        /// <summary>
        /// Matching ignores case under the current culture. Any other Type text, including empty,
        /// gives Category.
        /// </summary>
        private ShortcutType GetShortcutType(XElement xElement)
        {
            XElement typeElement = xElement.Element("Type");

            if (typeElement.Value.Equals("Component", StringComparison.CurrentCultureIgnoreCase))
            {
                return ShortcutType.Component;
            }
            if (typeElement.Value.Equals("Tab", StringComparison.CurrentCultureIgnoreCase))
            {
                return ShortcutType.Tab;
            }
            return ShortcutType.Category;
        }
    }
}
