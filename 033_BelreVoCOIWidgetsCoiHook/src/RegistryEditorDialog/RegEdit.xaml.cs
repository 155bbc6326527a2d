/*
 * Hosts the registry editor window and turns its lifecycle and button clicks into setting events.
 * The constructor binds a new RegistryEditorViewModel, and Loaded raises the static DialogEvents
 * so subscribed setting elements read their stored values. Update raises Saved and Cancel raises
 * Cancelling, and each then closes the window. Defaults only resets values. Closing raises Closed.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.COIWidgets.CoiHook;
using BelreVo.COIWidgets.CoiHook.SettingsManager;
using BelreVo.Utilities.Atlas;

namespace BelreVo.COIWidgets.CoiHook.RegistryEditorDialog
{
    public partial class RegEdit
    {
        private readonly RegistryEditorViewModel _registryEditorVm;

        #region ctor

        public RegEdit()
        {
            InitializeComponent();
            _registryEditorVm = new RegistryEditorViewModel();
            DataContext = _registryEditorVm;
            // Errors from the Loaded subscribers are logged, not thrown, so the window still shows
            // even if loading fails.
            Loaded += (sender, args) =>
            {
                try
                {
                    RegistryEditorViewModel.DialogEvents.OnLoaded(args);
                }
                catch (Exception e)
                {
                    Log.Error(e);
                }
            };
        }
        #endregion

        #region method impl

        private void LoggedClose()
        {
            try
            {
                Close();
            }
            catch (Exception e)
            {
                Log.Error("Error closing Registry Editor dialog", e);
                // The rethrow escapes the finally blocks of the Update and Cancel handlers.
                throw;
            }
        }

        /// <summary>
        /// Called on Update button click.
        /// Calls saving setting events.
        /// </summary>
        private void UpdateClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Subscribers skip any element whose value equals its original and record the
                // outcome in SuccessfullyPersistedSettings.
                var args = new SavingEventArgs { RoutedEvent = e.RoutedEvent, Source = e.Source, Handled = e.Handled };
                RegistryEditorViewModel.DialogEvents.OnSaved(args);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                // The window closes even when saving threw.
                LoggedClose();
            }
        }

        private void DefaultsClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // The window stays open, showing each element reset to its default value.
                RegistryEditorViewModel.DialogEvents.OnRestoreDefaults(e);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void CancelClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var args = new CancellingEventArgs
                {
                    RoutedEvent = e.RoutedEvent,
                    Source = e.Source,
                    Handled = e.Handled
                };

                // The first element with unsaved changes sets HasUnsavedSettings and Handled.
                // Later elements see Handled and return early.
                SettingsManagerViewModel.DialogEvents.OnCancelling(args);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            finally
            {
                LoggedClose();
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            try
            {
                // Closed is raised before the base call. Subscribed elements dispose and
                // unsubscribe from every dialog event.
                RegistryEditorViewModel.DialogEvents.OnClosed(e);
                base.OnClosed(e);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        #endregion
    }
}
