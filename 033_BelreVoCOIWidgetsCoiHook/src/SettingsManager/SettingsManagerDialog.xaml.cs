/*
 * Code-behind for the settings manager, which binds its XAML to itself. It leaves only through
 * paths that check IsDirty and Settings.ValidateSettings. Confirmations, error messages and the
 * search dialog open inside ChildDialog, while the host Dialog's DialogResult is set to finish.
 * The Close, SaveAndUpdate and last-chance paths call Settings.UpdateJS before setting
 * DialogResult. Toggle buttons show or collapse the StackPanels in LoadedControl and LoadAddInDock
 * and open their context menus.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using BelreVo.Platform.Dialogs;
using BelreVo.Platform.Dialogs.Controls;
using BelreVo.Platform.Dialogs.Forms;
using BelreVo.COIWidgets.CoiHook.UI;
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Platform.Environment;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /// <summary>
    /// Interaction logic for SettingsManagerDialog.xaml
    /// </summary>
    public partial class SettingsManagerDialog : INotifyPropertyChanged, IResizeableDialog
    {
        public SettingsManagerDialog()
        {
            InitializeComponent();
            // Both controls start disabled. DataContext is set after InitializeComponent, so
            // bindings resolve against this instance once the element tree exists.
            DdAutoSaveCheckBox.IsEnabled = false;
            RunAutoOpenHelpIcon.IsEnabled = false;
            DataContext = this;
        }

        /// <summary>
        /// With unsaved changes, asks first and leaves the outcome to OnLastChanceResult. Without
        /// changes, it finishes only when validation passes; on failure it shows an error in
        /// ChildDialog and stays open.
        /// </summary>
        private void Close()
        {
            if (IsDirty())
            {
                var dialogViewModel = new ConfirmationDialog { Title = Resources.SettingsManagerDialog_TitleText, Message = Resources.SettingsManagerDialog_UnsavedChangesPrompt, OkButtonText = Resources.SaveAndUpdateButtonText, Close = false };
                dialogViewModel.Result += OnLastChanceResult;
                ChildDialog.DialogController.DataContext = dialogViewModel;
                ChildDialog.OpenDialog();
            }
            else
            {
                if (!Settings.ValidateSettings())
                {
                    var dialogViewModel = new MessageDialog { Title = Resources.SettingsManagerDialog_TitleText, Message = Resources.SettingsManagerDialog_ErrorSavingSettings };
                    ChildDialog.DialogController.DataContext = dialogViewModel;
                    ChildDialog.OpenDialog();
                }
                else
                {
                    Settings.UpdateJS();
                    Dialog.DialogResult = true;
                }
            }
        }

        /// <summary>
        /// Saves only when there are changes and they validate. When changes fail validation
        /// nothing is saved, yet UpdateJS still runs and DialogResult is still set.
        /// </summary>
        private void SaveAndUpdate()
        {
            if (IsDirty() && Settings.ValidateSettings())
            {
                Settings.Save();
            }
            Settings.UpdateJS();
            Dialog.DialogResult = true;
        }

        private void OnCancel(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Calls Settings.Restore when the confirmation's result is OK; any other result changes
        /// nothing.
        /// </summary>
        private void OnResult(object sender, DialogHandlerEventArgs handlerDialog)
        {
            if (((ConfirmationDialog)sender).RelativeResult == RelativeResult.Ok)
            {
                Settings.Restore();
            }
        }

        private void OnLastChanceResult(object sender, DialogHandlerEventArgs handlerDialog)
        {
            // The child prompt is closed first, whichever button was pressed. If the answer is OK
            // but validation fails, nothing further happens and the settings dialog stays open.
            ChildDialog.DialogController.Close();
            if (((ConfirmationDialog)sender).RelativeResult == RelativeResult.Ok)
            {
                if (Settings.ValidateSettings())
                {
                    Settings.Save();
                    Settings.UpdateJS();
                    Dialog.DialogResult = true;
                }
            }
            else
            {
                // Any answer other than OK discards the edits through RestoreLastState, then
                // updates and finishes.
                Settings.RestoreLastState();
                Settings.UpdateJS();
                Dialog.DialogResult = true;
            }
        }

        private void OnClicked(object sender, RoutedEventArgs e)
        {
            var newsAndSearchDialog = new SearchDialog();
            ChildDialog.DialogController.DataContext = newsAndSearchDialog;
            ChildDialog.OpenDialog();
        }

        private void OnClickedSidebar(object sender, RoutedEventArgs e)
        {
            // Only the first child of LoadedControl is toggled. IsChecked is a nullable bool, so
            // the indeterminate state collapses the panel just like unchecked does.
            var comp = LoadedControl.Children[0] as StackPanel;
            var button = (ToggleButton)sender;
            comp.Visibility =
                button.IsChecked == true ?
                    Visibility.Visible :
                    Visibility.Collapsed;
        }
        private void OnToggleClick(object sender, RoutedEventArgs e)
        {
            // Collapses every StackPanel that FindVisualChildren returns under LoadedControl, then
            // opens the button's context menu below it.
            var uiElements = FindVisualChildren<StackPanel>(LoadedControl);
            foreach (StackPanel comp in uiElements)
            {
                comp.Visibility = Visibility.Collapsed;
            }

            var button = (ToggleButton)sender;
            button.ContextMenu.IsOpen = true;
            button.ContextMenu.Placement = PlacementMode.Bottom;
            button.ContextMenu.PlacementTarget = button;
        }
        private void OnLoadClickSidebar(object sender, RoutedEventArgs e)
        {
            // Same pattern as OnClickedSidebar, applied to the first child of LoadAddInDock.
            var comp = LoadAddInDock.Children[0] as StackPanel;
            var button = (ToggleButton)sender;
            comp.Visibility =
                button.IsChecked == true ?
                    Visibility.Visible :
                    Visibility.Collapsed;
        }

        private void OnLoadToggleClick(object sender, RoutedEventArgs e)
        {
            // Same as OnToggleClick, but over the panels in LoadAddInDock.
            var uiElements = FindVisualChildren<StackPanel>(LoadAddInDock);
            foreach (StackPanel comp in uiElements)
            {
                comp.Visibility = Visibility.Collapsed;
            }

            var button = (ToggleButton)sender;
            button.ContextMenu.IsOpen = true;
            button.ContextMenu.Placement = PlacementMode.Bottom;
            button.ContextMenu.PlacementTarget = button;
        }

        void OnClickedHyperlink(object sender, RoutedEventArgs e)
        {
            Hyperlink hyperLink1 = (Hyperlink)sender;
            // The link's original URI text is copied to the clipboard; nothing here navigates to
            // it.
            Clipboard.SetText(hyperLink1.NavigateUri.OriginalString);
            // A non-empty Tag becomes the message shown, and its OK sets DialogResult. An empty
            // Tag sets DialogResult at once. In both cases Settings.OnRefreshAf runs after that.
            if (!string.IsNullOrEmpty(hyperLink1.Tag.ToString()))
            {
                var messageDialog = new MessageDialog
                {
                    Title = Resources.SettingsManagerDialog_TitleText,
                    Message = hyperLink1.Tag.ToString(),
                    OkButtonText = "OK",
                };
                messageDialog.Result += (o, dialogResult) => Dialog.DialogResult = true;

                Dialog.ViewModel = messageDialog;
            }
            else
            {
                Dialog.DialogResult = true;
            }
            Settings.OnRefreshAf();
        }

        void IResizeableDialog.SizeToContent()
        {
            // The minimum and starting size are both 1000 by 680 before sizing to content.
            Dialog.MinWidth = 1000;
            Dialog.MinHeight = 680;
            Dialog.Width = 1000;
            Dialog.Height = 680;
            Dialog.MaximizeButtonState = Buttonstate.Show;
            Dialog.SizeToContent = SizeToContent.WidthAndHeight;
        }

        protected void onMouseLeftBottomDown(object sender, MouseEventArgs e)
        {
            // Enables the checkbox's tooltip only while the pointer is over it; checkboxes without
            // a tooltip are left untouched.
            var ttReplHeaderElement = (CheckBox)sender;
            if (ttReplHeaderElement.ToolTip != null)
            {
                ToolTipService.SetIsEnabled(ttReplHeaderElement, ttReplHeaderElement.IsMouseOver);
            }
        }
    }
}
