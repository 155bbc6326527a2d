/*
 * Code-behind for a modal settings dialog without configuration. It builds its view model,
 * disposes it when closed, and publishes its window handle in Globals.SidebarSettingsDialogHandle
 * while active.
 */
using System;
using BelreVo.TaskPane.Manager.ViewModel;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using System.Windows;

namespace BelreVo.TaskPane.Manager.Controls
{
    /// <summary>
    /// Interaction logic for SidebarSettings.xaml
    /// </summary>
    public partial class SidebarSettingsDialog : ModalDialog
    {
        public SidebarSettingsDialog()
        {
            // Setup errors are logged rather than thrown.
            try
            {
                InitializeComponent();
                DataContext = new SidebarSettingsDialogViewModel();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void CloseDialog(object sender, RoutedEventArgs e)
        {
            // The view model is disposed before closing, and only when it is present.
            if(DataContext is SidebarSettingsDialogViewModel vm) vm.Dispose();
            Close();
        }

        protected override void OnActivated(EventArgs e)
        {
            try
            {
                Globals.SidebarSettingsDialogHandle =  new System.Windows.Interop.WindowInteropHelper(this).Handle;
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
                // Closing either settings dialog clears the shared handle.
                Globals.SidebarSettingsDialogHandle = IntPtr.Zero;
                base.OnClosed(e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
