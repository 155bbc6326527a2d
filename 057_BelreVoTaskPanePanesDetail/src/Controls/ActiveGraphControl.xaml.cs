/*
 * A detail-pane control for the selected active graph, backed by an ActiveGraphViewModel stored as
 * its DataContext. After Register, the context manager calls it on selection changes, connection
 * changes and a refresh-end notification. Each of these paths runs RefreshOnNewContext, which
 * loads the control only when there is an online connection, the selection is an active graph and
 * the view model accepts the new selection, and unloads it in every other case. Errors in these
 * callbacks are logged rather than thrown. ActiveGraphControlLoader applies the same connection
 * and selection test to decide whether to create the control.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Detail.Properties;
using System.Windows.Threading;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;


namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for ActiveGraphControl.xaml
    /// </summary>
    public partial class ActiveGraphControl : RegionManagerControlBase, IContextChangedHandler, IContextCoiEventHandler, IContextConnectionChangedHandler
    {
        #region Constructors

        public ActiveGraphControl()
        {
            InitializeComponent();

            // The setter stores the view model as the DataContext, and the getter reads it back
            // from there.
            this.ActiveGraphInfo = new ActiveGraphViewModel();  
        }

        #endregion

        #region Methods

        private void RefreshOnNewContext(ContextManagerBase contextManager)
        {
            // Example: when offline, or online with another selection type, the method skips
            // straight to UnloadControl.
            if (contextManager.HasOnlineConnection && contextManager.CurrentSelectionContext == ContextSelectionType.ActiveGraph)
            { 
                // RefreshContext returning false also leads to unloading, even when the connection
                // and selection match.
                if (this.ActiveGraphInfo.RefreshContext(contextManager.CurrentSelectionInfo))
                {
                    LoadControl();
                    TPLogger.LogSidebarEvent("DetailDisplayActiveGraph");
                    // The return skips the UnloadControl call below.
                    return;
                }
            }
            UnloadControl();
        }
        
        public override void Dispose()
        {
            try
            {
                // Base disposal runs first; the view model is then disposed and the DataContext
                // cleared, so a second Dispose finds null and skips that step.
                base.Dispose();
                if (ActiveGraphInfo != null)
                {
                    ActiveGraphInfo.Dispose();
                    ActiveGraphInfo = null;
                }
            
            }

            catch (Exception e)
            {
                // Errors during disposal are logged, not rethrown.
                TPLogger.Error(e);
            }
        }
        
        /// <summary>
        /// Static, so callers can test a selection without creating a control; it passes the test
        /// to the view model.
        /// </summary>
        public static bool IsActiveGraphSelected(OfficeSelectionInfoBase selectionInfo)
        {
            return ActiveGraphViewModel.IsActiveGraphSelected(selectionInfo);
        }

        #endregion

        #region Getters/Setters

        private ActiveGraphViewModel ActiveGraphInfo
        {
            // Yields null once the DataContext is cleared or holds an object of another type.
            get { return this.DataContext as ActiveGraphViewModel; }
            set { this.DataContext = value; }
        }

        #endregion


        #region IContextChangedHandler Members Implementation

        public void HandleContextChanged(ContextManagerBase contextManager, BelreVo.Utilities.Office.SelectionChangedEventArgs e)
        {
            try
            {
                RefreshOnNewContext(contextManager);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region IContextCoiEventHandler Members Implementation

        public void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e)
        {
            try
            {
                // Only this action ID triggers a refresh; every other action is ignored.
                if (e.ActionID == "ActiveGraphRefresh_EndNotification")
                    RefreshOnNewContext(contextManager);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region IContextConnectionChangedHandler Members Implementation

        public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                RefreshOnNewContext(contextManager);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #region Registration

        /// <summary>
        /// Registers the UI handler with the context manager
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Register(ContextManagerBase contextManager)
        {
            // Virtual, so subclasses can change how the control attaches to the context manager.
            contextManager.RegisterContextHandler(this);
        }

        /// <summary>
        /// Unregisters the UI handler with the context manager
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        #endregion
    }
    
    public class ActiveGraphControlLoader : IDetailControlLoader
    {
        #region IDetailControlLoader Members Implementation

        public bool ShouldLoad(ContextManagerBase contextManager)
        {
            // This is the same test as the first check in RefreshOnNewContext, without the view
            // model's RefreshContext step, so a created control can still unload itself on
            // refresh.
            return contextManager.HasOnlineConnection && contextManager.CurrentSelectionContext == ContextSelectionType.ActiveGraph;
        }

        public RegionManagerControlBase CreateDetailControl()
        {
            // Each call builds a new control with its own view model.
            return new ActiveGraphControl();
        }

        #endregion
    }
}
