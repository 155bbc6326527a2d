/*
 * Shows audit details for a formula selection. The context manager drives the three handler
 * methods, and the connection and selection handlers both go through Refresh: the control loads
 * when the view model accepts the current query and unloads otherwise. The view model is held only
 * as the DataContext, so AuditFormulaInfo reads null once Dispose clears it or the DataContext
 * holds another type. Register and Unregister add and remove this control as a handler on a
 * context manager, and IsPowerPoint is set once, at construction, from the host application name.
 */
using System;
using System.Windows;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// A view that shows various pieces of the parsed out formula, including but not limited to the 
    /// formula string, reference identifiers, dates, and screens.
    /// </summary>
    public partial class AuditFormulaControl : RegionManagerControlBase, IContextChangedHandler
    {
        /// <summary>
        /// Dependency property for determining if we are in PowerPoint mode
        /// </summary>
        public static readonly DependencyProperty IsPowerPointProperty =
            DependencyProperty.Register("IsPowerPoint", typeof(bool),
                typeof(AuditFormulaControl), new PropertyMetadata(false));

        /// <summary>
        /// Constructs an instance of the AuditFormulaControl
        /// </summary>
        public AuditFormulaControl()
        {
            InitializeComponent();

            // Assigned through the property, so the new view model becomes the DataContext that
            // the XAML bindings read.
            AuditFormulaInfo = new AuditFormulaViewModel();

            // Unloading disposes only the child view models; the view model itself is disposed
            // only in Dispose.
            Unloaded += OnUnloaded;

            SizingPanel.SetExtraSpacePriority(this, 2);

            // Exact string match; any other host name leaves IsPowerPoint at its default of false.
            if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
            {
                IsPowerPoint = true;
            }
        }

        void OnUnloaded(object sender, RoutedEventArgs e)
        {
            if (AuditFormulaInfo != null)
                AuditFormulaInfo.DisposeAllVMs();
        }

        #region IContextHandler

        private void Refresh(ContextManagerBase contextManager)
        {
            // The view model has already taken the new query by the time this returns true, so
            // LoadControl shows data that is already refreshed.
            if (RefreshOnNewContext(contextManager))
            {
                // Note: this is pretty gross and almost certainly caused by a bug in ExtBarHelper.cs in BelreVo.Utilities.Office
                if (Globals.ConnectedToOffice && Globals.OfficeAppInfo.Version == "14.0" && !SidebarUtilities.IsNet45OrNewer())
                    UnloadControl();

                LoadControl();

            }
            else
            {
                // Every rejected context unloads the control: offline, a non-formula selection, a
                // null query, a query flagged for reference retry, or a query the view model's
                // Refresh turns down.
                UnloadControl();
            }
        }

        /// <summary>
        /// The view model's Refresh runs only after all four guards pass, and its return value
        /// alone then decides load or unload.
        /// </summary>
        private bool RefreshOnNewContext(ContextManagerBase contextManager)
        {
            if (contextManager.CurrentSelectionContext != ContextSelectionType.Formula ||
                !contextManager.HasOnlineConnection)
                return false;

            var query = contextManager.CurrentQuery;
            if (query == null)
                return false;

            if (query.RetryReferenceEvaluation)
                return false;

            // Side effect: the view model is updated with the query here, even when it then
            // returns false and the control unloads.
            return AuditFormulaInfo.Refresh(query);
        }

        public override void Dispose()
        {
            try
            {
                // Base disposal runs first; an exception from either step is logged rather than
                // passed to the caller.
                base.Dispose();

                if (AuditFormulaInfo != null)
                {
                    AuditFormulaInfo.Dispose();
                    // Clearing it sets DataContext to null, so OnUnloaded and the expander handler
                    // skip the view model afterwards.
                    AuditFormulaInfo = null;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// No backing field: reads cast DataContext, so a DataContext of any other type reads as
        /// null.
        /// </summary>
        private AuditFormulaViewModel AuditFormulaInfo
        {
            get { return DataContext as AuditFormulaViewModel; }
            set { DataContext = value; }
        }

        public virtual void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        public virtual void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        /// <summary>
        /// Determines whether the host Office application is PowerPoint.  This property is bound to the IsPowerPoint
        /// dependency property.
        /// </summary>
        public bool IsPowerPoint
        {
            get { return (bool)GetValue(IsPowerPointProperty); }
            set { SetValue(IsPowerPointProperty, value); }
        }


        #region IContextHandler Members

        /// <summary>
        /// Connection changes re-run the same load or unload decision as selection changes;
        /// exceptions are logged so they do not reach the context manager.
        /// </summary>
        public void HandleConnectionStatusChanged(ContextManagerBase contextManager, BelreVo.TaskPane.FuelService.ConnectionStatusChangedEventArgs e)
        {
            try
            {
                Refresh(contextManager);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e)
        {
            try
            {
                // Ignored while the control is not loaded, so only a control in the visual tree
                // restores its expanders.
                if (e.ActionID == "RestoreExpanderState" && IsLoaded && AuditFormulaInfo != null)
                {
                    AuditFormulaInfo.RestoreExpandersState();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            try
            {
                Refresh(contextManager);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion

        #endregion IContextHandler
    }
}
