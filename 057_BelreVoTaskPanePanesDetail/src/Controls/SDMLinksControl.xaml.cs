using System;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for SDMLinksControl.xaml
    /// </summary>
    public partial class SDMLinksControl : RegionManagerControlBase, IContextChangedHandler, IContextCoiEventHandler
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public SDMLinksControl()
        {
            // The XAML must be built before the view model is assigned, so the named elements
            // exist when bindings resolve against the new data context.
            InitializeComponent();

            // The view model is stored as the DataContext itself, so anything that replaces
            // DataContext also replaces the view model this control works on.
            this.SdmLinkInfoViewModel = new SDMLinkInfoViewModel();

            // Priority 1 lets this control claim extra vertical space from the sizing panel, so
            // long link lists can grow before the scroll viewer takes over.
            SizingPanel.SetExtraSpacePriority(this, 1);
        }

        /// <summary>
        /// Refreshes the detail pane and layout
        /// </summary>
        private void RefreshOnActiveCellChange(ContextManagerBase contextManager)
        {
            try
            {
                // Both conditions must hold: a plain cell selection without an SDM formula unloads
                // the control rather than showing an empty list.
                if ((contextManager.CurrentSelectionContext == ContextSelectionType.CELLSELECTION) && SDMLinkInfoViewModel.IsSdmFormulaSelected())
                {
                    // Validation runs before LoadControl so the control is never shown with data
                    // from the previously selected cell.
                    this.SdmLinkInfoViewModel.ValidateSDMAndUpdateViewModel();
                    this.LoadControl();
                    TPLogger.LogSidebarEvent("DetailDisplaySdmLink");

                    // Start-up timing is reported once per control instance; later cell changes
                    // only log the sidebar event.
                    if (!_isStartupTimingNotified)
                    {
                        ContextManagerBase.UpdateStartUpTiming("SDMLinks", "", "");
                        _isStartupTimingNotified = true;
                    }
                }
                else
                {
                    this.UnloadControl();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed so one failed refresh does not break the other
                // context handlers.
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Dispose control.
        /// </summary>
        public override void Dispose()
        {
            try
            {
                if (this.SdmLinkInfoViewModel != null) {
                    // The view model is disposed before the reference is cleared; setting null
                    // also clears DataContext, so later handlers see no view model and return
                    // early.
                    this.SdmLinkInfoViewModel.Dispose();
                    this.SdmLinkInfoViewModel = null;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// SDM Link Info view model.
        /// </summary>
        private SDMLinkInfoViewModel SdmLinkInfoViewModel
        {
            get { return this.DataContext as SDMLinkInfoViewModel; }
            set { this.DataContext = value; }
        }

        /// <summary>
        /// Launch Manage Links dialog.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void LaunchManageLinks(object sender, RoutedEventArgs e)
        {
            // Execute the coi manage links action
            Coi.ExecuteCoiAction("RalroMexExcel.ShowLinkedItems");
            // The action runs before it is logged, so an exception from the action skips the log
            // entry.
            TPLogger.LogSidebarEvent("RalroMexExcel.ShowLinkedItems");
        }

        /// <summary>
        /// Expands SDM links
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ExpandSDMLinks(object sender, RoutedEventArgs e)
        {
            // Get the view model
            var sdmInfoModel = this.DataContext as SDMLinkInfoViewModel;

            // Validate the view model and set all cards to expand.
            if (sdmInfoModel == null) return;
            sdmInfoModel.SetExpandCollapse(true);
            TPLogger.LogSidebarEvent("RalroMexExcel.ExpandSDMLinks");
        }

        /// <summary>
        /// Collapses SDM links
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CollapseSDMLinks(object sender, RoutedEventArgs e)
        {
            // Get the view model
            var sdmInfoModel = this.DataContext as SDMLinkInfoViewModel;

            // Validate the view model and set all cards to collapse.
            if (sdmInfoModel == null) return;
            sdmInfoModel.SetExpandCollapse(false);
            TPLogger.LogSidebarEvent("RalroMexExcel.CollapseSDMLinks");
        }

        /// <summary>
        /// Handles a fired COI event.
        /// </summary>
        /// <param name="contextManager"></param>
        /// <param name="e"></param>
        public void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e)
        {
            try
            {
                // ActionID restore expander state, if the control is loaded.
                if (e.ActionID == "RestoreExpanderState" && this.IsLoaded)
                {
                    // IsLoaded is checked first because an unloaded control may have had its view
                    // model disposed and set to null.
                    this.SdmLinkInfoViewModel.RestoreExpanderState();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Refresh on excel context change.
        /// </summary>
        /// <param name="contextManager"></param>
        /// <param name="e"></param>
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            RefreshOnActiveCellChange(contextManager);
        }

        /// <summary>
        /// Registers the control with the context manager.
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        /// <summary>
        /// Unregisters the control from the context manager.
        /// </summary>
        /// <param name="contextManager"></param>
        public virtual void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }
    }

    /// <summary>
    /// Loader class for SDM control.
    /// </summary>
    public class SDMLinksControlLoader : IDetailControlLoader
    {
        /// <summary>
        /// Gets a value indicating whether the SDM control should be loaded.
        /// Only load control wrapper for active cell selection.
        /// </summary>
        public bool ShouldLoad(ContextManagerBase contextManager)
        {
            // Only the selection type is checked here; whether an SDM formula is selected is
            // decided later, so the control can be created and then stay unloaded.
            return contextManager.CurrentSelectionContext == ContextSelectionType.CELLSELECTION;
        }

        /// <summary>
        /// Creates a new SDM links control.
        /// </summary>
        public RegionManagerControlBase CreateDetailControl()
        {
            return new SDMLinksControl();
        }
    }
}
