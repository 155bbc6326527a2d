using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.ApplicationInterface.Scripting;
using log4net;
using log4net.Config;
using log4net.Core;
using log4net.Repository;
using log4net.Repository.Hierarchy;
using System.IO;
using BelreVo.Platform.Xml;
using BelreVo.Platform.Logging;

namespace BelreVo.Platform.ApplicationInterface
{
    // IMPORTANT NOTE TO MANAGED APPLICATION IMPLEMENTORS:
    /// Your implementing class should have a default empty parameterless constructor. Our infrastructure will not be able to instantiate your application, therefore, without one.
    /// In addition, we recommend that your implementing class be in a different assembly than the host BelreVo.Platform.ApplicationInterface.dll, otherwise we will not be able
    // to see your implementing class type, and the parameterless console application project we provide will include the assemblies for our automatically, and your class will not be found.
    // See the example plugin dll for an example.

    /// <summary>
    /// This is the base class for all plugins in the Platform Technology Office architecture.
    /// 1) To implement a plugin, start by subclassing ComponentApplication
    /// 2) Each member is documented in its own method, and virtual methods are provided by default in areas where
    /// the implementing application must provide functionality to extend from the host.
    /// 3) NOTE: Unlike COM objects, owner/derived objects over P/Invoke to managed code *cannot* control the lifetime of an
    /// external managed interface if the owner does not have a reference to the derived object. The API was therefore changed so that
    /// subclasses only need call specific methods of this base class to carry out their action, rather than both subclass unknown interfaces
    /// as well as needing to maintain references to new objects. See our API documentation for more information.
    /// </summary>
    public abstract class ComponentApplication : INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// The static constructor assigns Log, so the null initializer never stays in effect.
        /// </summary>
        internal static readonly ILog Log = null;
        private bool _IsClosing = false;
        private bool _IsClosed = false;

        private IHostHook _HostHook;
        private HostApplicationSettings _HostApplicationSettings;
        private IDictionary<string, object> _ObservableProperties;
        private ScriptingDispatcher _ScriptingDispatcher;
        private ApplicationStateProcessor _StateProcessor;
        private IntPtr _ApplicationHwnd;
        private IntPtr _PluginAppHwnd;

        private bool _IsLocked;

        /// <summary>
        /// This method must be overriden to create customized windows. See IHostedWindow and our API Notes.
        /// </summary>
        /// <param name="parentHwnd">The parent window.</param>
        /// <returns></returns>
        public abstract IHostedWindow CreateWindow(IntPtr parentHwnd);
        //This area is used to set up some static logging settings that must be set
        //by the assembly that uses log4net, which should be the implementor of this
        //class.
        static ComponentApplication()
        {
            //Set up the log4net repository for all applications.
            LogManager.CreateRepository("Hephaestus", typeof(Hierarchy));

            // The internal log rerouter is set up only when a watched config directory is
            // configured.
            if (LoggingStartupConfigurator.WatchedConfigDir != null)
            {
                LoggingStartupConfigurator.InitializeInternalLogRerouter();
            }

            //Manually wire up each of the repositories.
            //Note: This doesn't look at the watched directory. 
            //It duplicates the normal log4net behavior when a Repository is configured and does nothing else.
            Log = LogManager.GetLogger("Hephaestus", typeof(ComponentApplication));
            // The handler is subscribed before existing repositories are walked, so repositories
            // created later are initialised too.
            LoggerManager.RepositorySelector.LoggerRepositoryCreatedEvent += LoggerRepositoryCreatedEvent;
            foreach (ILoggerRepository repo in LogManager.GetAllRepositories())
            {
                LoggerRepositoryInit(repo);
            }
        }

        private static void LoggerRepositoryCreatedEvent(object sender, LoggerRepositoryCreationEventArgs e)
        {
            LoggerRepositoryInit(e.LoggerRepository);
        }

        private static void LoggerRepositoryInit(ILoggerRepository r)
        {
            if (r == null) return;

            Hierarchy hierarchy = r as Hierarchy;
            // Every repository must be a Hierarchy. Any other kind fails type initialisation.
            if (hierarchy == null) throw new InvalidOperationException(string.Format("Repository {0} is not of type Hierarchy", r.Name));

            //Hook up events that monitor changes in the logging configuration.
            //Also reset the default configuration if the repository hasn't been configured yet.
            if (!hierarchy.Configured)
            {
                // Handlers are hooked and defaults restored only on the first, unconfigured pass.
                // This stops handlers being hooked twice for the same repository.
                HookUpRepositoryLoggingEvents(hierarchy);
                LoggingStartupConfigurator.RestoreRepositoryDefaults(hierarchy);
            }

            //If watched directory configuration is enabled, give that a shot.
            if (LoggingStartupConfigurator.WatchedConfigDir != null && Directory.Exists(LoggingStartupConfigurator.WatchedConfigDir))
            {
                // The watched-directory config is applied on top of the defaults. If no valid file
                // is found, the defaults are put back.
                bool success = LoggingStartupConfigurator.ConfigureWatched(hierarchy);

                //Restore the repository defaults if watched configuration failed to find a valid config file.
                if (!success) {
                    LoggingStartupConfigurator.RestoreRepositoryDefaults(hierarchy);
                }
            }
        }

        private static void HookUpRepositoryLoggingEvents(ILoggerRepository repo)
        {
            repo.ConfigurationChanged += Repository_ConfigurationChanged;
            repo.ConfigurationReset += Repository_ConfigurationReset;
            repo.ShutdownEvent += Repository_ShutdownEvent;
        }

        public ComponentApplication()
        {
            // A do-nothing hook stands in until the host attaches, so calls made before attachment
            // never hit null.
            _HostHook = new DummyHook();
            _HostApplicationSettings = new HostApplicationSettings();
            _ObservableProperties = new Dictionary<string, object>();
        }

        void IDisposable.Dispose()
        {
            _HostHook.Dispose();
            _HostApplicationSettings.Dispose();
        }

        private static void Repository_ShutdownEvent(Object sender, EventArgs e)
        {
            ILoggerRepository repository = sender as ILoggerRepository;
            // The Log field is in use before this can fire for any repository hooked after type
            // initialisation.
            Log.Info(string.Format("Repository {0} is being shut down", repository.Name));
        }

        private static void Repository_ConfigurationChanged(Object sender, EventArgs e)
        {
            ILoggerRepository repository = sender as ILoggerRepository;
            Log.Info(string.Format("Configuration for repository {0} has been changed", repository.Name));
        }

        private static void Repository_ConfigurationReset(Object sender, EventArgs e)
        {
            ILoggerRepository repository = sender as ILoggerRepository;
            Log.Info(string.Format("Configuration for repository {0} has been reset", repository.Name));
        }

        /// <summary>
        /// This property represents the managed contanier of BelreVo Platform provided settings, such as time zone, number format, and others.
        /// Use this to access the host configured settings.
        /// </summary>
        public HostApplicationSettings HostApplicationSettings
        {
            get
            {
                return _HostApplicationSettings;
            }
        }

        public ITopLevelApplicationState State
        {
            get
            {
                return InternalState;
            }
        }

        internal ApplicationState InternalState
        {
            get;
            private set;
        }

        public IntPtr ApplicationHwnd
        {
            get { return _ApplicationHwnd; }
            internal set
            {
                _ApplicationHwnd = value;
            }
        }

        protected virtual void UpdateAppHwnd() { }

        public IntPtr PluginAppHwnd
        {
            get { return _PluginAppHwnd; }
            internal set
            {
                _PluginAppHwnd = value;
                // Subclasses learn of each new plugin hwnd through UpdateAppHwnd, which runs after
                // the field has been set.
                UpdateAppHwnd();
            }
        }

        public bool ApplicationDirty
        {
            get { return Get<bool>("ApplicationDirty"); }
            set { Set("ApplicationDirty", value, true); }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler Activated;
        public event EventHandler Deactivated;
        public event EventHandler<ClosingEventArgs> Closing;
        public event EventHandler Closed;

        public string Title
        {
            get { return Get<string>("Title"); }
            set { Set("Title", value, true); }
        }

        public double Width
        {
            get { return Get<double>("Width"); }
            set { Set("Width", value, true); }
        }

        public double Height
        {
            get { return Get<double>("Height"); }
            set { Set("Height", value, true); }
        }

        public bool ScrollbarVisible
        {
            get { return Get<bool>("ScrollbarVisible"); }
            set { Set("ScrollbarVisible", value, true); }
        }

        public bool ToolbarVisible
        {
            get { return Get<bool>("ToolbarVisible"); }
            set { Set("ToolbarVisible", value, true); }
        }

        public IEnumerable<string> ActiveSymbols
        {
            get { return Get<IEnumerable<string>>("ActiveSymbols"); }
            // Null is stored as an empty array, and the sequence is copied so that later changes
            // to the caller's collection do not alter the stored value.
            set { Set("ActiveSymbols", (value ?? Enumerable.Empty<string>()).ToArray(), true); }
        }

        public IEnumerable<PortfolioProperties> ActivePortfolios
        {
            get { return Get<IEnumerable<PortfolioProperties>>("ActivePortfolios"); }
            set { Set("ActivePortfolios", (value ?? Enumerable.Empty<PortfolioProperties>()).ToArray(), true); }
        }

        internal IEnumerable<string> SupportedScriptActions
        {
            get
            {
                // The dispatcher is created lazily on first use.
                SetUpScripting();
                return _ScriptingDispatcher.AvailableActions.Select((d => d.Name));
            }
        }

        internal IHostHook HostHook
        {
            get
            {
                return _HostHook;
            }
            set
            {
                // The previous hook is disposed before it is replaced, and null becomes a new
                // DummyHook, so HostHook is never null.
                _HostHook.Dispose();
                _HostHook = value ?? new DummyHook();
            }
        }

        /// <summary>
        /// Returns the current controller id to the caller if available. Does not initiate protocol.
        /// Note that GetControllerId will *always* fail in all known classic plugin hosting containers.
        /// As such, no component should *ever* depend upon retrieving a valid controller id.
        /// </summary>
        /// <param name="controllerId">The controller id, if any.</param>
        /// <returns>true if the controller id is returned, false if it is not available, or 
        /// cannot be communicated across component iframes by the host.</returns>
        /// <remarks>This functionality is only relevant to plugins hosted in other plugins. It has no meaning in Office or WPF. 
        /// Note that GetControllerId will *always* fail in all known classic plugin hosting containers. As such, no component 
        /// should *ever* depend upon retrieving a valid controller id.</remarks>
        public bool GetControllerId(out string controllerId)
        {
            return HostHook.GetControllerId(out controllerId);
        }

        /// <summary>
        /// Shuts down the application.
        /// </summary>
        public void Close()
        {
            Close(true);
        }

        /// <summary>
        /// Query the host for its broadcast menu items
        /// Empty menu items denote separators
        /// It is the implementing applications responsiblity
        /// to either add menu items when Close is called
        /// or build the menu statically
        /// </summary>
        /// <returns>
        /// </returns>
        public BroadcastMenu GetBroadcastMenu()
        {
            return _HostHook.BroadcastMenu;
        }

        /// <summary>
        /// Finishes with any ongoing changes and opens a mail editor with the current context message.
        /// The host owns the mail editor as a modeless dialog or window. The plugin will be notified via Close if it is to close.
        /// Saving intention up to component, host will take component's lead.
        /// </summary>
        public void ShareComponentAsEmail()
        {
            _HostHook.ShareComponentAsEmail();
        }

        /// <summary>
        /// Finishes with any ongoing changes, and opens a shortcut management utility.
        /// The host will owns the shortcut management utility as a modeless dialog or window. 
        /// The plugin will be notified via Close if the component is to close.
        /// Saving intention up to component, host will take component's lead.
        /// </summary>
        public void ManageShortcuts()
        {
            _HostHook.ManageShortcuts();
        }

        internal void Close(bool canCancel)
        {
            // This guard makes Close re-entrant-safe. A second call while Closing handlers run, or
            // after close, does nothing.
            if (_IsClosed || _IsClosing)
            {
                // This is either a duplicative call to Close, in which case the
                // code ran below during the first invocation would be accidentally re-run,
                // or we're already waiting for the closing event.
                return;
            }

            _IsClosing = true;

            // A host-initiated close (canCancel false) skips the Closing event, so handlers cannot
            // veto it.
            if (canCancel)
            {
                ClosingEventArgs e = new ClosingEventArgs();
                OnClosing(e);
                if (e.Cancel)
                {
                    // On cancel the flag is reset, so a later Close can try again.
                    _IsClosing = false;
                    return;
                }
            }

            // The order is: Closed handlers, then subclass Shutdown, then mark closed, then tell
            // the host. Because _IsClosed is set after OnClosed, the Closed event still fires.
            OnClosed();
            Shutdown();

            _IsClosed = true;
            HostHook.CloseApplication();

            _IsClosing = false;
        }

        protected virtual void Shutdown() { }

        internal void InitializeState(ApplicationState state)
        {
            // State must be assigned before the processor loads it. The subclass Load runs last
            // and sees populated properties.
            InternalState = state;
            _StateProcessor = new ApplicationStateProcessor(this);
            _StateProcessor.Load();
            Load();
        }

        public virtual void Load()
        {

        }

        internal void DoSave()
        {
            // The base state is saved first, then the subclass. Dirty is cleared only if both
            // succeed, and clearing it notifies the host.
            _StateProcessor.Save();
            Save();
            ApplicationDirty = false;
        }

        /// <summary>
        /// This is an implementable method. Other containers may attempt to save or store this plugin's current state.
        /// Your application should typically do any final state updates, then call into this base class's DoSave method.
        /// You should then override this re-implement it and perform any additional work or saving, and can reference
        /// your managed state through the usual objects.
        /// </summary>
        public virtual void Save()
        {

        }

        public virtual void OpenOptionsDialog()
        {

        }

        public virtual void OpenSelectedDocument()
        {

        }

        /// <summary>
        /// When the identifier widget is not available to a component, this method provides an entry point to allow the host to 
        /// request the application to set the focus back to the identifier.
        /// </summary>
        public virtual void SetFocusOnIdentifierWidget()
        {

        }

        /// <summary>
        /// Entry point for implementing applications to perform an action requested by the host.
        /// This method is usually initiated from a UI gesture in AssetManagement (such as
        /// plugins running on the charting control).
        /// The valid known actions and expected message behaviours are defined in the BelreVo Platform Integration Specification.
        /// Components must conform with that specification, and are not obligated to implement any action.
        /// Host software may choose any action (valid or invalid) and include them in the ActionManager xml utility for user consumption.
        /// </summary>
        /// <param name="action">What action to perform. Must be one of the keywords in the BelreVo Platform Integration Specification, and implemented/handled.</param>
        /// <param name="payload">Payload containing information for the action. Format is defined in the BelreVo Platform Integration Specification.</param>
        public virtual void Action(string action, string payload)
        {

        }

        internal void DoUpdateState(ApplicationState state)
        {
            // Base properties are merged before the subclass override sees the new state.
            _StateProcessor.Merge(state);
            UpdateState(state);
        }

        /// <summary>
        /// If you wish to implement your own state updating protocol, you can override this method.
        /// </summary>
        /// <param name="newState">new key value pairs for the component. Can update and add new keys. Can touch any keys in your plugin.</param>
        public virtual void UpdateState(IApplicationState newState)
        {

        }

        public virtual void Print()
        {

        }

        public virtual void Download()
        {

        }

        public virtual void ZoomIn()
        {

        }

        public virtual void ZoomOut()
        {

        }

        public virtual void ZoomReset()
        {

        }

        public virtual void OnScreenPositionChanging()
        {

        }

        public virtual void RefreshData()
        {

        }

        /// <summary>
        /// Gives the implementing application a chance to augment the menu. Not implemented in all hosts.
        /// </summary>
        /// <param name="menu"></param>
        public void AugmentMenu(IMenu menu)
        {
            HostHook.AugmentMenu(menu);
        }

        public bool IsNavigationEnabled
        {
            get { return Get<bool>("IsNavigationEnabled"); }
            set { Set("IsNavigationEnabled", value, true); }
        }

        public bool ShouldNavigationMatchAllProperties
        {
            get { return Get<bool>("ShouldNavigationMatchAllProperties"); }
            set { Set("ShouldNavigationMatchAllProperties", value, true); }
        }

        #region Protected

        /// <summary>
        /// Closing is not raised once the application has closed.
        /// </summary>
        internal void OnClosing(ClosingEventArgs e)
        {
            if (Closing != null)
            {
                if (!_IsClosed)
                {
                    Closing(this, e);
                }
            }
        }

        internal void OnClosed()
        {
            if (Closed != null)
            {
                if (!_IsClosed)
                {
                    Closed(this, new EventArgs());
                }
            }
        }

        #endregion Protected

        internal void RunScriptAction(string action, IApplicationState args, string ticker, string file)
        {
            SetUpScripting();
            _ScriptingDispatcher.Dispatch(action, args, ticker, file);

        }

        private void SetUpScripting()
        {
            if (_ScriptingDispatcher == null)
            {
                _ScriptingDispatcher = new ScriptingDispatcher(this, HostHook);
            }
        }

        internal void PrepareScript(ApplicationState state)
        {
            _StateProcessor.ExportScript(state);
        }

        internal void OnActivated()
        {
            if (Activated != null)
            {
                Activated(this, new EventArgs());
            }
        }

        internal void OnLockedChanged(bool newValue)
        {
            // IsLocked raises PropertyChanged on every assignment, even when the value is the
            // same.
            OnPropertyChanged("IsLocked");

            if (newValue)
            {
                OnLocked();
            }
            else
            {
                OnUnlocked();
            }
        }

        protected virtual void OnLocked()
        {
        }

        protected virtual void OnUnlocked()
        {
        }

        public bool IsLocked
        {
            get
            {
                return _IsLocked;
            }
            internal set
            {
                _IsLocked = value;
                OnLockedChanged(value);
            }
        }

        internal void OnDeactivated()
        {
            if (Deactivated != null)
            {
                Deactivated(this, new EventArgs());
            }
        }

        /// <summary>
        /// This property is getting or setting the broadcast mode that the component should have.
        /// The OpenChannel
        /// Mirror
        /// OpenPortfolio
        /// NoBroadcast
        /// 
        /// AutoLink
        /// Specifies that the plugin should currently be linked to all of the 
        /// user's channels. Clicking on the plugin should display the channels. 
        /// 
        /// ClosedChannel
        /// Specifies that the plugin should currently be linked to a selection 
        /// of the user's custom channels. Clicking on the plugin should display the channels.
        /// 
        /// NoBroadcast
        /// Specifies that the plugin should currently not be linked to any broadcast 
        /// channels. Clicking on the plugin should not display the channels. 
        /// 
        /// </summary>
        public BroadcastMode BroadcastMode
        {
            get { return Get<BroadcastMode>("BroadcastMode"); }
            set { Set("BroadcastMode", value, true); }
        }

        public BroadcastMode PortfolioBroadcastMode
        {
            get { return Get<BroadcastMode>("PortfolioBroadcastMode"); }
        }

        /// <summary>
        /// The read-only list of all selected channels within {BroadcastModes}.Custom mode.
        /// </summary>
        public IEnumerable<string> SelectedBroadcastChannels
        {
            get { return Get<IEnumerable<string>>("SelectedBroadcastChannels"); }
        }

        public bool IsChannelAuditTurnedOn
        {
            get { return Get<bool>("IsChannelAuditTurnedOn"); }
            set { Set("IsChannelAuditTurnedOn", value, true); }
        }

        /// <summary>
        /// The read-only enumeration of all Shortcut objects with the application.
        /// </summary>
        public IEnumerable<Shortcut> Shortcuts
        {
            get { return Get<IEnumerable<Shortcut>>("Shortcuts"); }
        }

        /// <summary>
        /// This functionality allows the component to select the channel.
        /// Typically, this is only expected to be used in a form of a menu, and not designed for clicks or interactive use.
        /// </summary>
        /// <param name="name">Channel name</param>
        public void SelectChannelWithName(string name)
        {
            _HostHook.AddChannelWithName(name);
        }

        public void UnSelectChannelWithName(string name)
        {
            _HostHook.RemoveChannelWithName(name);
        }

        #region INotifyPropertyChanged

        protected void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(name));
            }
        }

        internal T Get<T>(string name)
        {
            object result;
            if (_ObservableProperties.TryGetValue(name, out result))
            {
                // A stored value of another type throws InvalidCastException. A missing key gives
                // default(T), so false, 0 or null.
                return (T)result;
            }

            return default(T);
        }

        internal void Set<T>(string name, T value, bool notifyHost = false)
        {
            // An unchanged value raises no events and no host notification.
            var old = Get<T>(name);
            bool valueChanged = !Object.Equals(old, value);

            // Sequences are compared by their elements, not by reference. Without this, every
            // freshly copied array would count as a change.
            if (old != null && value != null && typeof(IEnumerable).IsAssignableFrom(typeof(T)))
            {
                IEnumerable<object> oldSequence = ((IEnumerable)old).Cast<object>();
                IEnumerable<object> newSequence = ((IEnumerable)value).Cast<object>();
                valueChanged = !(oldSequence.SequenceEqual(newSequence));
            }

            if(valueChanged)
            {
                _ObservableProperties[name] = value;
                OnPropertyChanged(name);
                if (notifyHost)
                {
                    HostHook.PropertyChanged(name);
                }
            }
        }

        [Conditional("DEBUG")]
        private void ValidateProperty(string name, Type type)
        {
            // This check runs only in DEBUG builds. It requires a public property with the given
            // name and a compatible type.
            if(!GetType().GetProperties().Any(pi => pi.Name == name && pi.PropertyType.IsAssignableFrom(type)))
            {
                throw new InvalidOperationException(string.Format("Attempted to get or set nonexistent property {0} (of type {1})", name, type));
            }
        }

        #endregion

        /// <summary>
        /// Every member here does nothing. Query methods report failure, and BroadcastMenu is null.
        /// </summary>
        private class DummyHook : IHostHook
        {

            #region IDisposable Members

            void IDisposable.Dispose()
            {

            }

            #endregion

            #region IHostHook Members

            public void CloseApplication()
            {

            }

            public void AugmentMenu(IMenu menu)
            {

            }

            public void PropertyChanged(string property)
            {

            }


            public void ScriptActionComplete(ScriptResult result)
            {

            }

            public bool GetControllerId(out string id)
            {
                id = null;
                return false;
            }

            public bool ShareComponentAsEmail()
            {
                return false;
            }

            public bool ManageShortcuts()
            {
                return false;
            }

            public bool AddChannelWithName(string name)
            {
                return false;
            }

            public bool RemoveChannelWithName(string name)
            {
                return false;
            }

            public BroadcastMenu BroadcastMenu
            {
                get { return null; }
            }

            #endregion
        }
    }
}
