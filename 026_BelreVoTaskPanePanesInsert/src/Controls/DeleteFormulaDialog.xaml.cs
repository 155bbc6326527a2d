using System;
using System.Windows;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for DeleteFormulaDialog.xaml
    /// </summary>
    public partial class DeleteFormulaDialog
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DeleteFormulaDialog"/> class.
        /// </summary>
        /// <param name="isScreening">whether screening</param>
        public DeleteFormulaDialog(bool isScreening)
        {
            this.InitializeComponent();

            // The dialog stays disabled until the view model reports its initialization result.
            this.IsEnabled = false;
            var vm = new DeleteFormulaViewModel(isScreening);
            // Subscribes before the view model is set as the data context, so a result raised once
            // loading starts is not missed.
            vm.Initialized += this.vm_Initialized;
            this.DataContext = vm;

            // Closing is blocked while progress is shown; Closed disposes the view model.
            this.Closing += this.DeleteFormulaDialog_Closing;
            this.Closed += this.DeleteFormulaDialog_Closed;
        }

        /// <summary>
        /// Handles the <see cref="Window.Closing"/> event of the <see cref="DeleteFormulaDialog"/> control.
        /// Prevents the window from closing during loading.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.ComponentModel.CancelEventArgs"/> instance containing the event data.</param>
        private void DeleteFormulaDialog_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Cancelling here keeps the window open while work is in progress, including closes
            // started by the dialog itself.
            if (this.DataContext is DeleteFormulaViewModel vm && vm.IsProgressVisible)
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Handles the <see cref="Window.Closed"/> event of the <see cref="DeleteFormulaDialog"/> ctrl.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void DeleteFormulaDialog_Closed(object sender, EventArgs e)
        {
            if (this.DataContext is DeleteFormulaViewModel vm)
            {
                // Disposes the view model after the window has closed, so it is not disposed while
                // still in use.
                vm.Dispose();
            }
        }

        /// <summary>
        /// Handles the <see cref="DeleteFormulaViewModel.Initialized"/> event of the <see cref="DeleteFormulaViewModel"/> control.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="DeleteFormulaViewModel.InitializationEventArgs"/> instance containing the event data.</param>
        private void vm_Initialized(object sender, DeleteFormulaViewModel.InitializationEventArgs e)
        {
            try
            {
                if (e.IsSuccess)
                {
                    this.IsEnabled = true;
                }
                else
                {
                    // On failure the user is told and the dialog closes with a negative result.
                    FdsMessageBox.Show(Properties.Resources.DeleteDialogError);
                    this.DialogResult = false;
                    this.Close();
                }
            }
            catch (Exception ex)
            {
                // Errors from showing the message or closing are logged rather than thrown out of
                // the event handler.
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Handles the <see cref="System.Windows.Controls.Button.Click"/> event of the
        /// primary command button control.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult marks the dialog as confirmed for the caller that showed it.
            this.DialogResult = true;
            this.Close();
        }
    }
}
