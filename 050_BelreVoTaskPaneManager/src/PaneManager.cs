/*
 * Routes named action IDs, from the hot key connector or from callers of ProcessActionID, to
 * handlers that load, show, hide, focus and configure a sidebar container, and it manages that
 * container's load, enable/disable, visibility and disposal. The constructor sets the resource
 * culture, optionally loads and connects hot keys, then builds a dictionary from action ID to an
 * ActionIDCaller. Each caller runs a fixed sequence: optional startup timing, an optional prefetch
 * that starts a one-time background initialization, an optional Load, then its main action.
 * Derived classes supply the loader, container, panes control, settings window, extra callers and
 * default tab. SyncRoot, _wasTimed and _hotKeys are static, so every instance shares them.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Media;
using BelreVo.Platform.Browser;
using BelreVo.TaskPane.FuelService;
using static BelreVo.TaskPane.FuelService.Services.InsertTabInfoService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using static BelreVo.TaskPane.Lib.Globals;
using BelreVo.TaskPane.Popout;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.PowerPoint;
using Globals = BelreVo.TaskPane.Lib.Globals;
using Constants = BelreVo.TaskPane.Lib.Globals.Constants;

#endregion

namespace BelreVo.TaskPane.Manager
{
    public abstract class PaneManager : IPaneManager, IDisposable
    {
        /// <summary>
        /// Raised by OnVisibilityChanged after AllPanes.IsVisible has been synced, and raised twice
        /// in a row by EnsureMenuVisibleSetting.
        /// </summary>
        public event EventHandler<VisibilityChangedEventArgs> VisibilityChanged;
        /// <summary>
        /// Raised only through OnReceivedUnhandledActionID, which only BroadcastingActionIDCaller
        /// calls, after its own actions have run.
        /// </summary>
        public event EventHandler<UnhandledActionIDEventArgs> ReceivedUnhandledActionID;

        /// <summary>
        /// Built once in the constructor; when two callers share an ID, the first one added keeps
        /// the key.
        /// </summary>
        private readonly Dictionary<string, ActionIDCaller> ActionIDDictionary;
        /// <summary>
        /// Static, so one lock guards IsInitialized and _initializing for every instance, even
        /// though those flags are per instance.
        /// </summary>
        private static readonly object SyncRoot = new object();
        /// <summary>
        /// True while a background initialization is queued or running, so a second InitializeTab
        /// call does not start another one.
        /// </summary>
        private bool _initializing;
        /// <summary>
        /// Kept so that Load(ContainerBase) can also connect the container's hot keys when loading
        /// is deferred past the constructor.
        /// </summary>
        private bool _shouldLoadHotKeys;
        /// <summary>
        /// Created by DocBeforeClose; ToggleVisibility and ReParentToWindow call CompleteOperation
        /// on it when it is set.
        /// </summary>
        private BrowserDocCloseIssueWorkaround _browserIssueWorkaround;
        /// <summary>
        /// Created by DocBeforeClose, used by the next ReParentToWindow and then cleared, so it
        /// acts at most once per DocBeforeClose.
        /// </summary>
        private BlankPaneOnReparentWorkaround _blankPaneOnReparentWorkaround;
        /// <summary>
        /// Raised with true just before the modal settings dialog opens and with false after it
        /// closes.
        /// </summary>
        public event EventHandler<SettingDialogVisibilityArgs> SettingsDialogVisibilityEvent;

        /// <summary>
        /// Load makes a caller invoke PaneManager.Load before its main action; Load returns at once
        /// if already loaded.
        /// </summary>
        protected enum LoadFlag
        {
            Load = 0,
            DoNotLoad = 1
        }

        /// <summary>
        /// Time makes a caller go through TimeStartup, which starts timing only for the first timed
        /// action in the process.
        /// </summary>
        protected enum TimeFlag
        {
            Time = 0,
            DoNotTime = 1
        }

        /// <summary>
        /// Binds one action ID to an ordered chain of steps; subclasses change only how the main
        /// action is built.
        /// </summary>
        protected class ActionIDCaller
        {
            private readonly bool _shouldTimeStartup;
            private readonly string _actionID;
            private readonly bool _callLoad;
            private readonly bool _hasPrefetchService;
            private readonly Action _prefetchService;
            protected Action _mainAction;

            public string ActionID => _actionID;

            /// <summary>
            /// The enum flags are turned into bools once, so CallActions only tests fields.
            /// </summary>
            public ActionIDCaller(string actionID, Action mainAction, LoadFlag shouldLoad, TimeFlag shouldTime,
                Action prefetchService = null)
            {
                _shouldTimeStartup = shouldTime.Equals(TimeFlag.Time);
                _actionID = actionID;
                _callLoad = shouldLoad.Equals(LoadFlag.Load);
                _hasPrefetchService = prefetchService != null;
                _prefetchService = prefetchService;
                _mainAction = mainAction;
            }

            /// <summary>
            /// Timing runs first so it covers the prefetch and the load, and the prefetch runs
            /// before Load so background initialization starts as early as possible. A null main
            /// action is allowed, leaving only the flagged steps. The base class ignores param.
            /// </summary>
            public virtual void CallActions(PaneManager parent, object param = null)
            {
                if (_shouldTimeStartup) TimeStartup(_actionID);
                if (_hasPrefetchService) _prefetchService.Invoke();
                if (_callLoad) parent.Load();
                if (_mainAction == null) return;
                _mainAction.Invoke();
            }
        }

        /// <summary>
        /// With a null main action, as for ActiveGraphRefresh_EndNotification, raising
        /// ReceivedUnhandledActionID is its only effect, so subscribers outside this class handle
        /// the ID.
        /// </summary>
        protected class BroadcastingActionIDCaller : ActionIDCaller
        {
            public BroadcastingActionIDCaller(string actionID, Action mainAction, LoadFlag shouldLoad, TimeFlag shouldTime,
                Action prefetchService = null)
                : base(actionID, mainAction, shouldLoad, shouldTime, prefetchService) { }

            public override void CallActions(PaneManager parent, object param = null)
            {
                base.CallActions(parent, param);
                parent.OnReceivedUnhandledActionID(ActionID);
            }
        }

        /// <summary>
        /// The base gets a lambda that passes an empty string, so a call with a null param hands
        /// the handler "".
        /// </summary>
        protected class StringArgActionIDCaller : ActionIDCaller
        {
            private readonly Action<string> _mainActionWithStringArg;

            public StringArgActionIDCaller(string actionID, Action<string> mainAction, LoadFlag shouldLoad, TimeFlag shouldTime,
                Action prefetchService = null)
                : base(actionID, () => { mainAction.Invoke(""); }, shouldLoad, shouldTime, prefetchService)
            {
                _mainActionWithStringArg = mainAction;
            }
            /// <summary>
            /// A non-null param that is not a string makes the cast throw InvalidCastException,
            /// which ProcessActionID catches and logs.
            /// </summary>
            public override void CallActions(PaneManager parent, object param = null)
            {
                if ((string)param != null)
                    _mainAction = () => { _mainActionWithStringArg.Invoke((string)param); };

                base.CallActions(parent, param);
            }
        }

        /// <summary>
        /// The base gets a lambda that passes false; CallActions rebuilds the main action on every
        /// call.
        /// </summary>
        protected class BooleanArgActionIDCaller : ActionIDCaller
        {
            private readonly Action<bool> _mainActionWithBooleanArg;

            public BooleanArgActionIDCaller(string actionID, Action<bool> mainAction, LoadFlag shouldLoad, TimeFlag shouldTime,
                Action prefetchService = null)
                : base(actionID, () => { mainAction.Invoke(false); }, shouldLoad, shouldTime, prefetchService)
            {
                _mainActionWithBooleanArg = mainAction;
            }

            /// <summary>
            /// Any param that is not a boxed bool gives false; for example the string "true" yields
            /// null from the as-cast, and the null-coalescing then yields false.
            /// </summary>
            public override void CallActions(PaneManager parent, object param = null)
            {
                bool boolParam = (param as bool?) ?? default(bool);
                _mainAction = () => { _mainActionWithBooleanArg.Invoke(boolParam); };

                base.CallActions(parent, param);
            }
        }

        /// <summary>
        /// gets typed pane loader object.
        /// </summary>
        /// <returns></returns>
        protected abstract PaneLoaderBase GetPaneLoader();

        /// <summary>
        /// gets typed/derived container
        /// </summary>
        /// <param name="panesControl"></param>
        /// <returns></returns>
        protected abstract ContainerBase GetTopLevelContainer(PanesControl panesControl);

        /// <summary>
        /// get panesControl from the derived pane loader instance
        /// </summary>
        /// <param name="loader"></param>
        /// <returns></returns>
        protected abstract PanesControl GetPanesControl(PaneLoaderBase loader);

        /// <summary>
        /// gets the derived settingsWindow object
        /// </summary>
        /// <returns></returns>
        protected abstract ModalDialog GetSettingsWindow();

        /// <summary>
        /// Called during PopulateActionIdDictionary to allow derived classes
        /// to populate the additional Action IDs
        /// </summary>
        /// <returns></returns>
        protected abstract List<ActionIDCaller> GetActionIDCallers();

        /// <summary>
        /// default Pane TabId
        /// </summary>
        protected abstract string DefaultTabId { get; }

        /// <summary>
        /// Base callers are added before the derived ones, and the first caller for an ID wins, so
        /// a derived caller that reuses a base ID such as "SetFocus" is logged and dropped.
        /// </summary>
        private Dictionary<string, ActionIDCaller> PopulateActionIdDictionary()
        {
            // For the Show* callers, the second argument to ActivateTab is setFocus, chosen by the
            // host application name: ShowEditTab takes focus only in Excel, and ShowPitchlyTab
            // only in PowerPoint. The polling and notification IDs skip Load so they work before
            // the sidebar exists.
            var tIdCallers = new List<ActionIDCaller>
            {
                new ActionIDCaller("ToggleVisibility", ToggleVisibility, LoadFlag.Load, TimeFlag.Time,
                    () => InitializeTab(ServiceManager.InitializeService)),
                new ActionIDCaller("SetFocus", TakeFocus, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("SwapFocus", SwapFocus, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("ShowDetailTab", () => { ActivateTab(Constants.TabIdDetail, true); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(ServiceManager.InitializeService)),
                new ActionIDCaller("ShowInsertTab", () => { ActivateTab(Constants.TabIdInsert, true); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(() => ServiceManager.GetInsertTabInfo(
                        new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name), false))),
                new ActionIDCaller("ShowEditTab",
                    () => { ActivateTab(Constants.TabIdEdit, Globals.OfficeAppInfo.Name == "Microsoft Excel"); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(()
                        => ServiceManager.GetInsertTabInfo(new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name), false))),
                new StringArgActionIDCaller("ShowOiRemoteTab", featureId => { ActivateTab(featureId,
                    Globals.OfficeAppInfo.Name == "Microsoft Excel" || Globals.OfficeAppInfo.Name == "Microsoft PowerPoint" || Globals.OfficeAppInfo.Name == "Microsoft Word"); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(ServiceManager.InitializeService)),
                new ActionIDCaller("ShowPitchlyTab", () => { ActivateTab(Constants.TabIdPitchly, Globals.OfficeAppInfo.Name == "Microsoft PowerPoint"); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(() => ServiceManager.GetInsertTabInfo(
                        new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name), false))),
                new ActionIDCaller("ShowCloudRefreshTab", () => { ActivateTab(Constants.TabIdCloudRefresh, Globals.OfficeAppInfo.Name == "Microsoft Excel"); }, LoadFlag.Load,
                    TimeFlag.Time, () => InitializeTab(() => ServiceManager.GetInsertTabInfo(
                        new InsertTabInfoArgsBase(Globals.OfficeAppInfo.Name), false))),
                new ActionIDCaller("FdsCodeRecalc_StartNotification", () => { OfficeMonitor.IsPollingPaused = true; },
                    LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("FdsCodeRecalc_EndNotification", () => { OfficeMonitor.IsPollingPaused = false; },
                    LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("PausePolling", () => { OfficeMonitor.IsPollingPaused = true; }, LoadFlag.DoNotLoad,
                    TimeFlag.DoNotTime),
                new ActionIDCaller("ResumePolling", ResumePolling, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("AppDisconnect", Disconnect, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("DocBeforeClose", DocBeforeClose, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new ActionIDCaller("RevertToDefaults", RevertToDefaults, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("RevertToDefaultsTabs", RestoreDefaultTabs, LoadFlag.Load, TimeFlag.DoNotTime),
                new BooleanArgActionIDCaller("ToggleAllowDragAndDropTabs", ToggleAllowDragAndDropTabs, LoadFlag.Load, TimeFlag.DoNotTime),
                new StringArgActionIDCaller("SetDockedWidth", SetDockedWidth, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("SidebarSettings", ShowSidebarSettings, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("ManageHotkeys", ManageHotKeys, LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("NextTab", () => Container.SelectNextPane(), LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("PreviousTab", () => Container.SelectPreviousPane(), LoadFlag.Load,
                    TimeFlag.DoNotTime),
                new ActionIDCaller("ApplicationSave", ApplicationSave, LoadFlag.Load, TimeFlag.DoNotTime),
                new StringArgActionIDCaller("HighlightActiveFields", param => { HighlightActiveFields(param); },
                    LoadFlag.Load, TimeFlag.DoNotTime),
                new ActionIDCaller("UnhighlightActiveFields", UnhighlightActiveFields, LoadFlag.Load, TimeFlag.DoNotTime),
                //Called when office initiated action triggers reparenting the sidebar
                new StringArgActionIDCaller("ReParent", param => { ReParentToWindow(param); }, LoadFlag.DoNotLoad,
                    TimeFlag.DoNotTime),
                new ActionIDCaller("WindowChange", ContextRefreshCheck, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),

                //Notify fuel-only services of action
                new ActionIDCaller("ActiveGraphRefresh_StartNotification", null, LoadFlag.DoNotLoad, TimeFlag.DoNotTime),
                new BroadcastingActionIDCaller("ActiveGraphRefresh_EndNotification", null, LoadFlag.DoNotLoad,
                    TimeFlag.DoNotTime)
            };

            // Derived classes may return null to add nothing.
            var derivedIDCallers = GetActionIDCallers();
            if (derivedIDCallers != null) tIdCallers.AddRange(derivedIDCallers);

            var tIdDictionary = new Dictionary<string, ActionIDCaller>();

            foreach (var ac in tIdCallers)
            {
                // A duplicate ID is skipped rather than overwriting the earlier entry.
                if (tIdDictionary.ContainsKey(ac.ActionID))
                {
                    TPLogger.Warn("Multiple actionIDCallers mapped one action ID : " + ac.ActionID);
                    continue;
                }

                tIdDictionary[ac.ActionID] = ac;
            }

            return tIdDictionary;


        }

        /// <summary>
        /// Both resource cultures are set before Load so the UI built during load uses them. Any
        /// exception is logged and swallowed, so construction completes but the steps after the
        /// failing one do not run.
        /// </summary>
        protected PaneManager(bool suppressLoadOnInit, CultureInfo culture, bool shouldLoadHotKeys = false)
        {
            try
            {
                Properties.Resources.Culture = culture;
                BelreVo.TaskPane.Lib.Properties.Resources.Culture = culture;
                _shouldLoadHotKeys = shouldLoadHotKeys;
                // With suppressLoadOnInit set, loading waits until the first action that carries
                // LoadFlag.Load, the Visible setter, or EnsureLoadedAndVisible.
                if (!suppressLoadOnInit)
                    Load();

                if (shouldLoadHotKeys)
                    ConnectHotKeys();

                ActionIDDictionary = PopulateActionIdDictionary();
            }
            catch (Exception error)
            {
                TPLogger.Error("Failure initializing pane manager", error);
            }
        }

        /// <summary>
        /// Assigned in Load(ContainerBase) and set to null in Dispose, which is why most members
        /// test it first.
        /// </summary>
        protected ContainerBase Container { get; set; }
        private bool IsLoaded { get; set; }
        private bool IsInitialized { get; set; }
        public bool IsDisposed { get; set; }

        /// <summary>
        /// The connector is bound to the Office window handle, and every hot key press is routed
        /// into ProcessActionID. Because _hotKeys is static, a second instance replaces the first
        /// one's connector.
        /// </summary>
        private void ConnectHotKeys()
        {
            try
            {
                _hotKeys = Globals.NewHotKeyConnector(Globals.OfficeApplication.Hwnd);
                _hotKeys.HotKeyAction += ProcessActionID;
            }
            catch (Exception error)
            {
                TPLogger.Error("Pane Manager hot key initialization failed.", error);
            }
        }

        private void EnsureNotDisposed()
        {
            if (IsDisposed)
                throw new ObjectDisposedException("PaneManager");
        }

        /// <summary>
        /// Throws once disposed, and does nothing after a successful load.
        /// </summary>
        public void Load()
        {
            EnsureNotDisposed();

            if (IsLoaded)
                return;

            bool disableHardwareRendering;
            // Switches the whole process to software rendering only when the setting parses as
            // true; a missing or unparsable value leaves rendering unchanged.
            if (
                bool.TryParse(((SettingStore)Globals.GeneralRegistry).ReadString("DisableHardwareRendering"),
                    out disableHardwareRendering)
                )
            {
                if (disableHardwareRendering)
                {
                    RenderOptions.ProcessRenderMode = System.Windows.Interop.RenderMode.SoftwareOnly;
                }
            }

            if (ReadOnlySettings.EnableDebugTab)
            {
                // Keeps the number of service log entries read from the setting, with 20 as the
                // default.
                ServiceHistoryLogger.Enable(new IntSetting("FuelServiceLogEntriesToKeep", 20).Value);
            }

            // Builds the chain loader, then panes control, then top-level container, and hands the
            // container to the overload that does the actual load.
            var containerBase = GetTopLevelContainer(GetPanesControl(GetPaneLoader()));
            Load(containerBase);
        }

        /// <summary>
        /// A null container returns without setting IsLoaded, so a later call can try again.
        /// </summary>
        public void Load(ContainerBase container)
        {
            EnsureNotDisposed();
            if (IsLoaded || container == null)
                return;

            TPLogger.Debug("LOADING");

            Container = container;
            // The handlers are attached before Container.Load so activation and visibility changes
            // raised during the load are seen.
            Container.Activated += Container_Activated;
            Container.Deactivated += Container_Deactivated;
            Container.VisibilityChanged += Container_VisibilityChanged;

            Container.Load();

            if (_shouldLoadHotKeys)
            {
                var hotKeyContainer = Container as IHotKeyContainer;

                if (hotKeyContainer != null)
                    hotKeyContainer.ConnectHotKeys();
            }

            // Set only after the container has loaded; if Container.Load throws, IsLoaded stays
            // false.
            IsLoaded = true;

            // A container that is already visible never went through the Visible setter, so
            // subscribers are told here.
            if (Container.Visible)
                OnVisibilityChanged(new VisibilityChangedEventArgs(true));


        }

        /// <summary>
        /// The try/catch keeps handler exceptions from reaching the code that raises the container
        /// event.
        /// </summary>
        private void Container_Activated(object sender, EventArgs e)
        {
            try
            {
                Activate();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Container_Deactivated(object sender, EventArgs e)
        {
            try
            {
                Deactivate();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void Container_VisibilityChanged(object sender, VisibilityChangedEventArgs visibilityChangedEventArgs)
        {
            OnVisibilityChanged(visibilityChangedEventArgs);
        }

        /// <summary>
        /// Checked before EnsureNotDisposed, so while it is set Activate and Deactivate return
        /// quietly even after disposal.
        /// </summary>
        public bool IsActivateDeactivateSuspended { get; set; }

        public void Activate()
        {
            if (IsActivateDeactivateSuspended) return;
            EnsureNotDisposed();
            if (Container != null)
                Container.PanesControl.Activated();
        }

        public void Deactivate()
        {
            if (IsActivateDeactivateSuspended) return;
            EnsureNotDisposed();
            if (Container != null)
                Container.PanesControl.Deactivated();
        }

        /// <summary>
        /// Container is not checked here, so this requires a completed Load.
        /// </summary>
        public void AddPane(HostableControl pane)
        {
            Container.PanesControl.AllPanes.AddPane(pane);
        }

        public bool HasFocus
        {
            get
            {
                EnsureNotDisposed();
                return Container != null && Container.HasFocus();
            }
        }

        public void TakeFocus()
        {
            EnsureNotDisposed();
            if (Container != null)
            {
                Container.TakeFocus();
            }
        }

        public void GiveFocus()
        {
            EnsureNotDisposed();
            if (Container != null)
                AppDependentObjectFactory.SetFocusOnOffice();
        }

        /// <summary>
        /// Enable and Disable nest: only the last matching Enable re-enables the panes. For
        /// example, Disable, Disable, Enable leaves the count at 1 and the panes disabled. An
        /// Enable at count 0 logs a warning, and because the count is still 0 it calls Enabled
        /// again.
        /// </summary>
        public void Enable()
        {
            try
            {
                if (_disableCount > 0)
                    _disableCount--;
                else
                    TPLogger.Warn("Enable called with _disableCount of 0.");

                if (_disableCount == 0)
                {
                    EnsureNotDisposed();
                    if (Container != null && Container.PanesControl != null)
                        Container.PanesControl.Enabled();
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void Disable()
        {
            try
            {
                // The post-increment compares the old value, so only the 0 to 1 step disables the
                // panes; later calls only raise the count.
                if (_disableCount++ == 0)
                {
                    EnsureNotDisposed();
                    if (Container != null && Container.PanesControl != null)
                        Container.PanesControl.Disabled();
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// True while any Disable is outstanding, or when a container exists and its
        /// ShouldBeVisible is false; with no container only the count matters.
        /// </summary>
        private bool IsDisabled
        {
            get { return _disableCount > 0 || !(Container == null || Container.ShouldBeVisible); }
        }

        /// <summary>
        /// Moves focus to whichever side lacks it; when neither Office nor the sidebar has focus,
        /// nothing happens.
        /// </summary>
        private void SwapFocus()
        {
            if (AppDependentObjectFactory.OfficeHasFocus())
                TakeFocus();
            else if (Container != null && Container.HasFocus())
                GiveFocus();
        }

        /// <summary>
        /// Disposal also unhooks hot keys and raises SidebarClosing.
        /// </summary>
        private void Disconnect()
        {
            TPLogger.Info("Disconnect message received from CoiDirector. Shutting down Sidebar.");
            Dispose();
        }

        /// <summary>
        /// Prepares the two workaround objects that the next ToggleVisibility or ReParent action
        /// completes.
        /// </summary>
        private void DocBeforeClose()
        {
            _browserIssueWorkaround = new BrowserDocCloseIssueWorkaround(this);
            _blankPaneOnReparentWorkaround = new BlankPaneOnReparentWorkaround();
        }

        /// <summary>
        /// Returns null when the sidebar is hidden or has no current pane; otherwise it searches
        /// the current pane's visual tree, and it can still return null if no browser control is
        /// found.
        /// </summary>
        public BrowserControl GetBrowserControl()
        {
            TPLogger.Debug("GetBrowserControl: OfficeApplication.Hwnd: 0x" + Globals.OfficeApplication.Hwnd.ToString("X"));
            if (!Visible)
                return null;

            PaneViewModel pvm = Container.PanesControl.AllPanes.CurrentPane;

            if (pvm == null)
            {
                TPLogger.Warn("Sidebar is visible but no pane is selected unexpectedly.");
                return null;
            }
            BrowserControl browserControl = UIHelper.FindVisualChild<BrowserControl>(pvm.Pane);

            TPLogger.Debug("BrowserControl " + (browserControl == null ? "not found" : "found") + " under pane: " + Container.PanesControl.AllPanes.SelectedPaneId);
            return browserControl;
        }

        /// <summary>
        /// Message to ask coi-director to show the hotkey manager.
        /// </summary>
        private void ManageHotKeys()
        {
            if (Globals.HotKeyConnector != null)
            {
                Globals.HotKeyConnector.ShowHotKeyManager();
            }
        }

        /// <summary>
        /// The null-conditional call makes this a no-op before loading.
        /// </summary>
        public void RevertToDefaults()
        {
            EnsureNotDisposed();

            Container?.RevertToDefaults();
        }

        public void RestoreDefaultTabs()
        {
            EnsureNotDisposed();
            Container?.RestoreDefaultTabs();
        }

        public void ToggleAllowDragAndDropTabs(bool param)
        {
            EnsureNotDisposed();
            Container?.ToggleAllowDragAndDropTabs(param);
        }

        public void SetDockedWidth(string width)
        {
            EnsureNotDisposed();
            Container?.SetDockedWidth(width);
        }

        /// <summary>
        /// Raises the visibility event only when the dialog implements ISettingsDialog and someone
        /// subscribes. The Office window is set as owner so the dialog sits over Office, and
        /// ShowModalDialog blocks until it closes, so the false notification follows the close.
        /// </summary>
        public void ShowSidebarSettings()
        {
            var dlg = GetSettingsWindow();
            if (dlg == null)
                return;

            var visibilityEvent = dlg as ISettingsDialog;
            if (visibilityEvent != null && SettingsDialogVisibilityEvent != null)
                SettingsDialogVisibilityEvent(this, new SettingDialogVisibilityArgs(visibilityEvent, true));         

            var parent = new System.Windows.Interop.WindowInteropHelper(dlg);
            parent.Owner = Globals.OfficeApplication.Hwnd;
            dlg.ShowModalDialog();

            if (visibilityEvent != null && SettingsDialogVisibilityEvent != null)
                SettingsDialogVisibilityEvent(this, new SettingDialogVisibilityArgs(visibilityEvent, false));
        }

        /// <summary>
        /// Returns false rather than throwing when unloaded or disposed.
        /// </summary>
        public bool Visible
        {
            get
            {
                if (Container == null || IsDisposed)
                    return false;
            
                return Container.Visible;
            }
            // Setting true on an unloaded manager loads it first. The event is raised only on an
            // actual change, so setting the current value again raises nothing.
            set
            {
                EnsureNotDisposed();

                if (value && !IsLoaded)
                    Load();

                if (Container != null && Container.Visible != value)
                {
                    Container.Visible = value;
                    OnVisibilityChanged(new VisibilityChangedEventArgs(value));
                }
                
            }
        }

        /// <summary>
        /// Panes learn the new state before external subscribers are notified; exceptions,
        /// including a null container, are logged rather than passed on.
        /// </summary>
        protected virtual void OnVisibilityChanged(VisibilityChangedEventArgs e)
        {
            try
            {
                if (Container.PanesControl.AllPanes != null)
                    Container.PanesControl.AllPanes.IsVisible = e.Visible;
                VisibilityChanged?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Exceptions from subscribers are logged so they do not abort the broadcasting caller.
        /// </summary>
        protected virtual void OnReceivedUnhandledActionID(string actionID)
        {
            try
            {
                if (ReceivedUnhandledActionID != null)
                {
                    var ev = new UnhandledActionIDEventArgs(actionID);
                    ReceivedUnhandledActionID(this, ev);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// If the Sidebar is in an unititialized state the Office
        /// application was loaded while the network was down, this
        /// checks for connectivity and then refreshes the context.
        /// </summary>
        protected void InitializeTab(Action service)
        {
            // The test and set happen under the lock, so at most one background initialization
            // runs per instance, and none runs after one has succeeded.
            lock (SyncRoot)
            {
                if (IsInitialized || _initializing)
                    return;

                _initializing = true;
            }

            var asyncInit = new ContextCheckingBackgroundWorker();

            // On failure both flags are cleared, so the next action with a prefetch tries again.
            asyncInit.DoWork += (o, e) =>
            {
                try
                {
                    InitializeTabAsync(service);
                }
                catch (Exception ex)
                {
                    TPLogger.Error(ex);
                    lock (SyncRoot)
                    {
                        IsInitialized = false;
                        _initializing = false;
                    }
                }
            };

            asyncInit.RunWorkerAsync();
        }

        /// <summary>
        /// The service runs only when FdsApi.IsOnline reports true. Offline, IsInitialized stays
        /// false, so a later Show* or ToggleVisibility action retries; for example, Office started
        /// offline skips the service on the first toggle, and the first toggle after reconnecting
        /// runs it.
        /// </summary>
        private void InitializeTabAsync(Action service)
        {
            var doInitialize = FdsApi.IsOnline();
            if (doInitialize) service();

            lock (SyncRoot)
            {
                IsInitialized = doInitialize;
                _initializing = false;
            }
        }

        /// <summary>
        /// The IDs listed here bypass the IsDisabled check, so they still run while the sidebar is
        /// disabled or its container should not be visible. Other IDs are dropped silently at this
        /// point, before any logging. Unknown IDs and handler exceptions are logged, not thrown.
        /// </summary>
        public virtual void ProcessActionID(string ActionID, object param = null)
        {
            if (ActionID != "AppDisconnect" && ActionID != "ReParent" && ActionID != "ManageHotkeys" &&
                ActionID != "RevertToDefaults" && ActionID != "RevertToDefaultsTabs" && ActionID != "ToggleAllowDragAndDropTabs" && ActionID != "SetDockedWidth" && ActionID != "ToggleVisibility")
                if (IsDisabled)
                    return;

            try
            {
                TPLogger.Info("Processing ActionID " + ActionID);

                if (IsDisposed)
                {
                    TPLogger.Warn("PaneManager disposed. Will not process ActionID " + ActionID);
                    return;
                }

                if (ActionIDDictionary.ContainsKey(ActionID))
                {
                    ActionIDDictionary[ActionID].CallActions(this, param);
                }
                else
                {
                    TPLogger.Error("Unrecognized ActionID " + ActionID);
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error("Error processing ActionID " + ActionID, exception);
            }
        }

        /// <summary>
        /// Forwards with a null param, so argument-taking callers fall back to their defaults: an
        /// empty string, false, or the previously stored string action.
        /// </summary>
        public virtual void ProcessActionID(string ActionID)
        {
            ProcessActionID(ActionID, null);
        }

        /// <summary>
        /// Static, so only the first timed action in the process starts startup timing; each later
        /// timed action skips the startup event.
        /// </summary>
        private static bool _wasTimed;
        private static void TimeStartup(string actionID)
        {
            if (_wasTimed)
            {
                TimedEvents.SkipRunningStartupEvent();
                return;
            }
            _wasTimed = true;
            // ToggleVisibility is recorded as ShowDetailTab. For example, "ShowInsertTab" starts
            // timing with the name "ShowInsertTabAtSidebarStart".
            if (actionID == "ToggleVisibility")
                actionID = "ShowDetailTab";
            TimedEvents.StartStartupTiming(actionID, actionID + "AtSidebarStart");
        }

        /// <summary>
        /// Focus goes back to Office before the save is issued.
        /// </summary>
        private void ApplicationSave()
        {
            GiveFocus();
            Globals.OfficeApplication.Save();
        }

        /// <summary>
        /// The color string is mapped to an integer highlight color. The cast to
        /// PowerPointApplication throws when the host is not PowerPoint, and ProcessActionID logs
        /// that.
        /// </summary>
        private void HighlightActiveFields(string color)
        {
            int activeFieldHighlightColor = ActiveFieldFontHighlighter.GetColorForActiveFieldHighlighting(color);
            ActiveFieldFontHighlighter.TurnOnHighlighting(Globals.CoiDirector,
                    (PowerPointApplication)Globals.PowerPointApplication, activeFieldHighlightColor);
        }

        private void UnhighlightActiveFields()
        {
            ActiveFieldFontHighlighter.TurnOffHighlighting(Globals.CoiDirector, 
                    (PowerPointApplication)Globals.PowerPointApplication);
        }

        /// <summary>
        /// ActivateTab makes the sidebar visible and selects the detail tab without taking focus.
        /// </summary>
        public void EnsureLoadedAndVisible()
        {
            Load();

            ActivateTab(Constants.TabIdDetail, false);
        }

        /// <summary>
        /// Ensures that menus behave as expected when OiRemote is first loaded (no active value, not collapsed)
        /// </summary>
        /// <param name="visible"></param>
        public void EnsureMenuVisibleSetting(bool visible)
        {
            //Show/hide/toggle to VisibilityChanged event in order to set the initial menu state 
            if (VisibilityChanged == null) return;
            // Raising the opposite state first means subscribers see a change even when they
            // already hold the wanted state.
            VisibilityChanged(this, new VisibilityChangedEventArgs(!visible));
            VisibilityChanged(this, new VisibilityChangedEventArgs(visible));            
        }

        /// <summary>
        /// Making the sidebar visible loads it when needed, so Container is set before focus and
        /// selection. Focus is taken before the pane is selected.
        /// </summary>
        protected void ActivateTab(string id, bool setFocus)
        {
            if (!Visible)
                Visible = true;

            if (setFocus)
                Container.TakeFocus();

            Container.SelectPaneById(id, setFocus);
        }

        /// <summary>
        /// After showing, selects the default tab only if no pane is selected yet, so a previous
        /// selection is kept.
        /// </summary>
        protected void ToggleVisibility()
        {
            Visible = !Visible;

            if (Visible && string.IsNullOrEmpty(Container.SelectedPaneId))
                ActivateTab(DefaultTabId, false);

            _browserIssueWorkaround?.CompleteOperation();
        }

        /// <summary>
        /// Called when the sidebar has been reparented
        /// </summary>
        /// <param name="param"></param>
        private void ReParentToWindow(string param)
        {
            // The container is reparented first so that the browser workaround, the popouts and
            // the blank-pane re-show act on the new parent window.
            if (Container != null)
            {
                Container.ReparentToCurrentWindow(param);

                _browserIssueWorkaround?.CompleteOperation();

                PopoutManager.Reparent(param);
                _blankPaneOnReparentWorkaround?.HideAndReShow(this, Container);
                _blankPaneOnReparentWorkaround = null; // a work-around shot once is enough
            }
        }

        /// <summary>
        /// Unlike PausePolling, resuming also forces a context refresh when the sidebar is visible.
        /// </summary>
        private void ResumePolling()
        {
            OfficeMonitor.IsPollingPaused = false;

            if (Visible && Globals.ContextManager != null)
                Globals.ContextManager.ForceContextRefresh();
        }

        /// <summary>
        /// The refresh is forced before a suspended context manager is resumed; when hidden,
        /// nothing happens.
        /// </summary>
        private void ContextRefreshCheck()
        {
            if (Visible && Globals.ContextManager != null)
            {
                Globals.ContextManager.ForceContextRefresh();
                if (Globals.ContextManager.IsSuspended)
                    Globals.ContextManager.IsSuspended = false;
            }
        }

        /// <summary>
        /// Static, shared by all instances; set by ConnectHotKeys and cleared by Dispose.
        /// </summary>
        private static IHotKeyConnector _hotKeys;
        /// <summary>
        /// Number of outstanding Disable calls not yet matched by Enable.
        /// </summary>
        private int _disableCount;
        /// <summary>
        /// Guards against re-entry while disposal is in progress, for example from handlers that
        /// run when Visible is set to false.
        /// </summary>
        private bool _disposing;

        /// <summary>
        /// Visible is set to false before IsDisposed, so the setter's EnsureNotDisposed passes. The
        /// finally block marks the manager disposed even when teardown throws; SidebarClosing is
        /// then raised, and its errors are logged.
        /// </summary>
        public virtual void Dispose()
        {
            if (_disposing || IsDisposed)
                return;

            try
            {
                _disposing = true;

                PopoutManager.Close();

                if (IsLoaded)
                {
                    Visible = false;

                    if (Container != null)
                    {
                        // Handlers are detached before Container.Dispose so no events reach this
                        // manager from the disposed container.
                        Container.VisibilityChanged -= Container_VisibilityChanged;
                        Container.Deactivated -= Container_Deactivated;
                        Container.Activated -= Container_Activated;

                        Container.Dispose();
                        Container = null;
                    }
                }

                //While HotKeys are connected/disconnected in the LoadPaneManager/ShutDownPaneManager ribbon actions, 
                //try to dispose of the HotKeyConnector here as well
                if (_hotKeys != null)
                {
                    // Unhooking before disposal stops further hot key presses from reaching this
                    // manager; because _hotKeys is static, this ends hot keys for every instance.
                    _hotKeys.HotKeyAction -= ProcessActionID;
                    ((IDisposable)_hotKeys).Dispose();
                    _hotKeys = null;
                }
            }
            finally
            {
                IsDisposed = true;
                _disposing = false;
            }

            try
            {
                Globals.SidebarClosing(this, new EventArgs());
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
    }
}
