/*
 * WPF settings dialog that wires its buttons to the static SettingsManagerViewModel.DialogEvents
 * object, which announces load, cancel, save, restore-defaults and close. Cancel asks about
 * unsaved changes and may turn into a save. Save always closes with a true result, even when
 * persisting failed. A one-shot _shouldClose flag lets the cancel prompt veto a single close
 * request. After closing, the view model completes its actions according to whether the dialog was
 * accepted.
 */
using BelreVo.Interop.DataService;
using BelreVo.Platform.Presentation;
using BelreVo.Utilities.Office.OfficePreferences;
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Atlas;
using BelreVo.COIWidgets.CoiHook.SettingsManager;
using System.ComponentModel;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public partial class MainDialog : ConfirmationDialogWindow
    {
        /// <summary>
        /// See comment on <see cref="OnClosing"/> for an explanation behind the use of this flag
        /// </summary>
        bool _shouldClose = true;

        public MainDialog()
        {
            InitializeComponent();
            // A fresh view model is created per dialog; OnClosed and OnTabControlLoaded cast
            // DataContext back to this type.
            DataContext = new SettingsManagerViewModel();

            Loaded += (sender, args) => SettingsManagerViewModel.DialogEvents.OnLoaded(args);
        }

        void CancelClick(object sender, RoutedEventArgs e)
        {
            var cancellingArgs = new CancellingEventArgs
            {
                RoutedEvent = e.RoutedEvent,
                Source = e.Source,
                Handled = e.Handled
            };

            SettingsManagerViewModel.DialogEvents.OnCancelling(cancellingArgs);

            // If this is still false after OnCancelling has been raised, the dialog closes at once
            // without prompting.
            if (!cancellingArgs.HasUnsavedSettings)
            {
                _shouldClose = true;
                // Setting DialogResult on a window shown with ShowDialog closes it, which runs
                // OnClosing with _shouldClose already true.
                DialogResult = false;
                return;
            }

            var result = MessageBoxEx.Show(
                Properties.Resources.SettingsManagerDialog_UnsavedChangesPrompt,
                Properties.Resources.BelreVo,
                MessageBoxButton.YesNoCancel);

            switch (result)
            {
                case MessageBoxResult.Yes:
                    // Yes saves and closes through the same path as the Save button.
                    SaveClick(sender, e);
                    break;

                case MessageBoxResult.No:
                    _shouldClose = true;
                    DialogResult = false;
                    break;

                // Cancel, or dismissing the prompt, keeps the dialog open. The flag makes
                // OnClosing reject one close request that follows.
                default:
                    _shouldClose = false;
                    e.Handled = true;
                    break;
            }
        }

        void SaveClick(object sender, RoutedEventArgs e)
        {
            var savingArgs = new SavingEventArgs
            {
                RoutedEvent = e.RoutedEvent,
                Source = e.Source,
                Handled = e.Handled
            };

            SettingsManagerViewModel.DialogEvents.OnSaved(savingArgs);

            if (!savingArgs.SuccessfullyPersistedSettings)
            {
                MessageBoxEx.Show(
                   Properties.Resources.SettingsManagerDialog_ErrorSavingSettings,
                   Properties.Resources.BelreVo,
                   MessageBoxButton.OK);
            }

            // Reached even after a failed save, so the dialog still closes as accepted.
            _shouldClose = true;
            DialogResult = true;
        }

        void RemoveCacheClick(object sender, RoutedEventArgs e)
        {
            SettingsManagerViewModel.RemoveCache();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            if (!_shouldClose)
            {
                // Opening multiple confirmation dialogs in the same operation causes both to open and the final decision
                // making either dialog to be unclear.
                e.Cancel = true;
                // Reset so that only one close attempt is rejected and the next one succeeds.
                _shouldClose = true;
                return;
            }

            base.OnClosing(e);
        }

        protected override void OnClosed(EventArgs e)
        {
            // Listeners are notified before the base close handling. Afterwards the view model
            // receives DialogResult, with null treated as false.
            SettingsManagerViewModel.DialogEvents.OnClosed(e);

            base.OnClosed(e);

            ((SettingsManagerViewModel)DataContext).AutocompleteActionsOnClosed(DialogResult.GetValueOrDefault());
        }

        void RestoreDefaults(object sender, RoutedEventArgs e)
        {
            var result = MessageBoxEx.Show(
                Properties.Resources.SettingsManagerDialog_RestoreDefaultsPrompt,
                Properties.Resources.BelreVo,
                MessageBoxButton.YesNo);

            if (result == MessageBoxResult.Yes)
            {
                SettingsManagerViewModel.DialogEvents.OnRestoreDefaults(e);
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Caps the content at half the primary screen height, e.g. 540 on a screen 1080 pixels
            // high.
            MainContent.MaxHeight = SystemParameters.PrimaryScreenHeight * 0.5;
        }
        
        private void OnTabControlLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                var tabControl = ((TabControl)sender);

                foreach (TabItem item in tabControl.Items)
                {
                    // Exec users get the tab named fdsCodes preselected. The flag is read only
                    // once, when the tab control loads.
                    if (((SettingsManagerViewModel)DataContext).AccessInfoViewModel.IsExecUser && item.Name == "fdsCodes")
                    {
                        item.IsSelected = true;
                        break;
                    }

                }
            }
            catch (Exception ex)
            {
                // Failures such as an unexpected sender or DataContext type are only logged, and
                // the tab selection is left as it was.
                Log.Error("Caught exception while attempting to set Settings Manager TabControl index", ex);
            }
        }
    }
}
