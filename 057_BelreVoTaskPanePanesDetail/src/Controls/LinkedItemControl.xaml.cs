using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail.ViewModels;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    [SuppressMessage("Microsoft.Reliability", "CA2007:DoNotDirectlyAwaitATask")]
    public partial class LinkedItemControl : RegionManagerControlBase, IContextChangedHandler
    {
        /// <summary>
        /// Resolved once per instance from the host application, so a Word instance always opens
        /// the Word wizard and a PowerPoint instance the PowerPoint one.
        /// </summary>
        private readonly string ShowLinkedItemsWizard = GetWizardActionId();

        /// <summary>
        /// The refresh button's visibility is set each time the control is loaded into a region
        /// rather than here, so it follows the host application at load time.
        /// </summary>
        public LinkedItemControl()
        {
            this.InitializeComponent();
            LoadToRegion += UpdateRefreshLinkButton;
            // The view model is the DataContext, so the XAML bindings see it as soon as the
            // control is built.
            LinkedItemInformation = new LinkedItemViewModel();
        }

        private LinkedItemViewModel LinkedItemInformation
        {
            get
            {
                return DataContext as LinkedItemViewModel;
            }
            set
            {
                DataContext = value;
            }
        }

        /// <summary>
        /// Shown only when the context is LinkedItem and the selected object carries linked item
        /// info; any other selection unloads the control, so stale details never stay visible.
        /// </summary>
        private void RefreshOnNewContext(ContextManagerBase contextManager, SelectionChangedEventArgs eventArgs)
        {
            var selectedItemInfo = eventArgs.SelectionInfo.SelectedObject as ILinkedItemInfo;
            if (contextManager.CurrentSelectionContext == ContextSelectionType.LinkedItem && selectedItemInfo != null)
            {
                // The view model is refreshed before loading so the region never shows the
                // previous item's data.
                LinkedItemInformation.Refresh(selectedItemInfo);
                LoadControl();
                TPLogger.LogSidebarEvent("DetailDisplayLinkedItem");
            }
            else
            {
                UnloadControl();
            }
        }

        private void UpdateRefreshLinkButton(object sender, EventArgs e)
        {
            // The refresh link button is shown only when the host is Word; in PowerPoint it is
            // collapsed.
            this.RefreshLinkButton.Visibility = Globals.AppIsWord ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Registers this control as a context handler.
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        public void Register(ContextManagerBase contextManager)
        {
            // No registering is necessary here - the HandleContextChanged is called by the DetailPane
        }

        /// <summary>
        /// Unregisters this control as a context handler.
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        public void Unregister(ContextManagerBase contextManager)
        {
            // No registering is necessary here - the HandleContextChanged is called by the DetailPane
        }

        /// <summary>
        /// Handles when the context changes.
        /// </summary>
        /// <param name="contextManager">The context manager.</param>
        /// <param name="e">The event arguments.</param>
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            // Exceptions are logged and swallowed so one failing refresh cannot break the context
            // change for the rest of the pane.
            try
            {
                this.RefreshOnNewContext(contextManager, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Gets the wizard action id.
        /// </summary>
        /// <returns>The action id.</returns>
        private static string GetWizardActionId()
        {
            // Get the action id based on the app.
            return Globals.AppIsWord ? "RalroMexWord.ShowWizard" : "RalroMexPowerPoint.ShowWizard";
        }

        /// <summary>
        /// Opens the wizard through the COI.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The event arguments.</param>
        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            // The action id was fixed when the control was built and depends on the host
            // application.
            Coi.ExecuteCoiAction(this.ShowLinkedItemsWizard);
        }
    }
}
