/*
 * Hosts the detail pane, which shows a list of region controls chosen by a subclass. A subclass
 * sets _contextManager and then calls InitializeControls, which hands the views to a RegionManager
 * inside DetailControlPanel. The RegionManager's RegionsUpdated event drives the placeholder text.
 * When the pane is selected, every view that is an IContextHandler registers with the global
 * context manager and the context-changed views are told the current context. Deselecting the pane
 * unregisters those views, so hidden panes receive no context events. InitializeControls must run
 * before selection handling or placeholder updates, because those use _views and
 * _detailRegionManager.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.Properties;


namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Interaction logic for _control.xaml.  Using Handlers for specific types of objects rather than
    /// a secondary lookup.  When possible, we will send in specific types to the IContextHandler.
    /// </summary>
    public partial class DetailControl : HostableControl
    {
        #region private fields

        /// <summary>
        /// Subclasses assign this before calling InitializeControls, because the RegionManager is
        /// built with it and UpdateContexts calls through it.
        /// </summary>
        protected ContextManagerBase _contextManager;
        protected RegionManager _detailRegionManager;
        /// <summary>
        /// Null until InitializeControls runs; registration, unregistration and UpdateContexts all
        /// enumerate it.
        /// </summary>
        private List<RegionManagerControlBase> _views;

        #endregion

        #region constructors
        /// <summary>
        /// Constructor for the detail control
        /// </summary>
        public DetailControl()
        {
            try
            {
                // Set before InitializeComponent, so resource strings read from
                // Properties.Resources from here on use the sidebar language.
                Properties.Resources.Culture = SidebarSettings.Language;

                InitializeComponent();

                Loaded += OnLoaded;
            }
            catch (Exception stex)
            {
                // Errors are logged and swallowed, so the constructor itself does not throw.
                TPLogger.Error("Error initializing DetailControl", stex);
            }
        }

        /// <summary>
        /// Creates the RegionManager for the given views and listens for its region updates
        /// </summary>
        protected void InitializeControls(List<RegionManagerControlBase> views)
        {
            _views = views;
            _detailRegionManager = new RegionManager(_views, DetailControlPanel, _contextManager);
            _detailRegionManager.RegionsUpdated += UpdateNoDetailTextBlock;
        }

        protected virtual void UpdateNoDetailTextBlock(object sender, EventArgs e)
        {
            try
            {
                // The "no detail" text is shown only while no region is visible.
                NoDetailTextBlock.Visibility = _detailRegionManager.HasDetailAvailable() ? Visibility.Collapsed : Visibility.Visible;
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }

        #endregion

        #region Properties

        public override string ID
        {
            get { return Globals.Constants.TabIdDetail; }
        }

        public override string DisplayName
        {
            get { return Globals.Constants.TabDisplayNameDetail; }
        }

        #endregion

        /// <summary>
        /// Registers the controls to the events if this control is displayed 
        /// </summary>
        public override void OnPaneSelectedChanged()
        {
            base.OnPaneSelectedChanged();
            if (_contextManager == null)
            {
                // A missing manager is only logged; the steps below still run.
                TPLogger.Error("ContextManager is null");
            }
            if (PaneSelected)
            {
                RegisterHandlers();

                // Views receive no context events while unregistered, so after registering they
                // are told the current context at once.
                UpdateContexts();
            }
            else
            {
                UnregisterHandlers();
            }
        }

        #region Event Handler Management

        protected virtual void RegisterHandlers()
        {
            // Only views that implement IContextHandler register, and they register with
            // Globals.ContextManager rather than the _contextManager field.
            foreach (IContextHandler detailView in _views.OfType<IContextHandler>())
            {
                detailView.Register(Globals.ContextManager);
            }
        }

        protected virtual void UnregisterHandlers()
        {
            foreach (IContextHandler detailView in _views.OfType<IContextHandler>())
            {
                detailView.Unregister(Globals.ContextManager);
            }
        }

        protected virtual void UpdateContexts()
        {
            _contextManager.AlertContextChanged(_views.OfType<IContextChangedHandler>());
        }

        /// <summary>
        /// Disposing the region manager empties the panel and detaches its load and unload
        /// handlers, and then the view list is cleared.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_detailRegionManager != null)
                {
                    _detailRegionManager.Dispose();
                }
                if (_views != null)
                {
                    _views.Clear();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// The OnLoaded handler detaches itself after the first load.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // WPF can raise Loaded again when the control re-enters the visual tree, so the
                // handler removes itself to run only once.
                Loaded -= OnLoaded;
            }
            catch (Exception stex)
            {
                TPLogger.Error(stex);
            }
        }
        #endregion
    }
}
