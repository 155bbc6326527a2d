/*
 * Code-behind for a modal settings dialog whose view model is created in the constructor and
 * disposed when the dialog closes. While the dialog is active, its native window handle is
 * published in Globals.SidebarSettingsDialogHandle, and the handle is cleared on close. Configure
 * and the update button pass straight to the view model and return early if it is missing.
 */
using System;
using BelreVo.TaskPane.Manager.ViewModel;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using System.Windows;

namespace BelreVo.TaskPane.Manager.Controls
{
    /// <summary>
    /// Interaction logic for OutlookSidebarSettings.xaml
    /// </summary>
    public partial class OutlookSidebarSettingsDialog : ModalDialog, ISettingsDialog
    {
        public OutlookSidebarSettingsDialog()
        {
            // Construction errors are logged rather than thrown, which can leave the dialog
            // without a view model. The handlers below then return early.
            try
            {
                InitializeComponent();
                DataContext = new OutlookSidebarSettingsDialogViewModel();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void buttonUpdateTarget(object sender, RoutedEventArgs e)
        {
            if (DataContext is not OutlookSidebarSettingsDialogViewModel vm)
            {
                return;
            }

            vm.UpdateCustomSyvarelLink();
        }

        private void CloseDialog(object sender, RoutedEventArgs e)
        {
        if (DataContext is OutlookSidebarSettingsDialogViewModel vm)
        {
            // The view model is disposed before the window closes.
            vm.Dispose();
        }

            Close();
        }

        protected override void OnActivated(EventArgs e)
        {
            try
            {
                // The handle is recorded again on every activation.
                Globals.SidebarSettingsDialogHandle = new System.Windows.Interop.WindowInteropHelper(this).Handle;
                base.OnActivated(e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            try
            {
                // Closing this dialog zeroes the handle, which is shared with the other settings
                // dialog.
                Globals.SidebarSettingsDialogHandle = IntPtr.Zero;
                base.OnClosed(e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void Configure(System.Collections.Generic.IDictionary<string, object> config)
        {
            // A null config or a missing view model leaves the settings unchanged.
            if (config == null)
            {
                return;
            }

            if (DataContext is not OutlookSidebarSettingsDialogViewModel vm)
            {
                return;
            }

            vm.Configure(config);
        }
    }
}
