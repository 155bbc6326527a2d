using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// Interaction logic for EngineeringUtilities.xaml
    /// </summary>
    public partial class EngineeringUtilities : UserControl
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="EngineeringUtilities"/> class.
        /// </summary>
        public EngineeringUtilities()
        {
            InitializeComponent();
        }

        #endregion

        #region Controls

        /// <summary>
        /// Handles the button click event for the property leaks component.
        /// </summary>
        /// <param name="sender">Sender of the button.</param>
        /// <param name="e">Event that fired it.</param>
        private void btnPropertyLeaks_Click(object sender, RoutedEventArgs e)
        {
            // Creating or showing the window can throw, so the failure is shown in a message box
            // instead of escaping the click handler.
            try
            {
                var propertyWindow = new ReflectPropertyDescriptorWindow();
                propertyWindow.Show();
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, "Error");
            }
        }

        /// <summary>
        /// Handles the button click event for stopping polling.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event args.</param>        
        private void btnStopPolling_Click(object sender, RoutedEventArgs e)
        {
            RunSidebarAction("FdsCodeRecalc_StartNotification");
        }

        /// <summary>
        /// Handles the button click event for re-starting polling.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="e">The event args.</param>        
        private void btnStartPolling_Click(object sender, RoutedEventArgs e)
        {
            RunSidebarAction("FdsCodeRecalc_EndNotification");
        }

        /// <summary>
        /// Run an action!
        /// </summary>
        /// <param name="sender">Sender of the action.</param>
        /// <param name="e">Event that was fired.</param>        
        private void btnExecuteActionId_Click(object sender, RoutedEventArgs e)
        {
            // The text box is read when the dispatched delegate runs, not at click time, and empty
            // text is passed on as it stands.
            SidebarUtilities.InvokeOnDispatcher(() => Coi.ExecuteCoiAction(txtActionId.Text), DispatcherPriority.Normal);
        }

        /// <summary>
        /// Log An Error!
        /// </summary>
        /// <param name="sender">Sender of the action.</param>
        /// <param name="e">Event that was fired.</param>                
        private void btnLogError_Click(object sender, RoutedEventArgs e)
        {
            // Whatever the text box holds is logged as an error, including empty text.
            TPLogger.Error(customLogId.Text);
        }

        /// <summary>
        /// Executes an action command via the pane manager
        /// </summary>
        /// <param name="sidebarActionId">Id of the sidebar action.</param>
        private void RunSidebarAction(string sidebarActionId)
        {
            var paneManager = Globals.PaneManager;
            // Without a pane manager there is nothing to route the action to, so the click does
            // nothing.
            if (paneManager == null)
            {
                return;
            }

            // The local copy is captured so the dispatched call uses the instance checked above,
            // even if the global changes first.
            SidebarUtilities.InvokeOnDispatcher(() => paneManager.ProcessActionID(sidebarActionId), DispatcherPriority.Normal);
        }

        #endregion

        private void ResetServiceManagerButton_Click(object sender, RoutedEventArgs e)
        {
            // This runs directly on the clicking thread, whereas the action ids are queued through
            // the dispatcher.
            ServiceManager.Reset();
        }
    }
}
