/*
 * Builds and shows modal OK/cancel confirmation prompts for hotkey edits. Each public Show method
 * starts from a wrapping TextBlock made by GenerateTextBlock. It fills that block with plain runs
 * and emphasized runs that carry the caller's strings. It then passes the block to Show, which
 * hosts it in a ConfirmationDialogWindow owned by the given native window handle. The window's
 * okay and cancel commands set DialogResult, and Show maps that result to MessageBoxResult.OK or
 * MessageBoxResult.Cancel.
 */
using BelreVo.Platform.Presentation;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Documents;
using System.Windows.Controls;

namespace HotkeyManager {
    class ConfirmationDialog {
        static private Run CreateRun(string text) {
            var run = new Run(text);

            return run;
        }

        /// <summary>
        /// Caller-supplied values (hotkeys and descriptions) are set apart from the fixed wording
        /// with a bold run in the fixed RGB 255,204,0 foreground.
        /// </summary>
        static private Run CreateEmphasizedRun(string text) {
            var run =
                new Run(text) { 
                    Foreground = new SolidColorBrush(Color.FromRgb(255, 204, 0)), 
                    FontWeight = FontWeights.Bold
                };

            return run;
        }

        /// <summary>
        /// Every prompt starts from a fresh block with the same font, white text, wrapping and 15
        /// units of padding on each side. A Width of NaN is WPF's automatic size, so no fixed width
        /// is set.
        /// </summary>
        static private TextBlock GenerateTextBlock() {
            var content = 
                new TextBlock() {
                    FontSize = 12,
                    FontFamily = new FontFamily("arial"),
                    Foreground = Brushes.White,
                    TextWrapping = TextWrapping.Wrap,
                    /// setting the width will propagate a change to the relative max width of it's parent which then
                    /// allows it to be centered, however it never seems to recalculate the height, so the text gets 
                    /// cut off at the bottom.
                    Width = double.NaN,
                    Padding = new Thickness(15),
                };

            return content;
        }

        /// <summary>
        /// The sender is the dialog window because both command bindings are registered in that
        /// window's CommandBindings. Setting DialogResult on a window shown with ShowDialog closes
        /// it and makes ShowDialog return that value.
        /// </summary>
        static private void OnOkay(
            object sender,
            ExecutedRoutedEventArgs e) {

            ((sender as ConfirmationDialogWindow) as Window).DialogResult = true;
        }

        /// <summary>
        /// Handles the cancel command and the window close path, so ShowDialog returns false.
        /// </summary>
        static private void OnCloseOrCancel(
            object sender, 
            ExecutedRoutedEventArgs e) {

            ((sender as ConfirmationDialogWindow) as Window).DialogResult = false;
        }

        static private MessageBoxResult Show(IntPtr hostHwnd, TextBlock content) {
            var dialog =
                new ConfirmationDialogWindow() {
                    Title = "Confirmation",
                    Content = content,
                    // 090 names the okay/cancel dialog Active and its dark theme Carbon.
                    DialogType = DialogMode.Active,
                    DialogThemeType = DialogThemeMode.Carbon,
                    CommandBindings = {
                        new CommandBinding(ConfirmationDialogWindow.CancelCommand, OnCloseOrCancel),
                        new CommandBinding(ConfirmationDialogWindow.OkayCommand, OnOkay)
                    }
                };

            // The owner must be set before ShowDialog, so the WPF dialog is tied to the native
            // host window that the hotkey editor lives in.
            var dialogInterop = new System.Windows.Interop.WindowInteropHelper(dialog);

            dialogInterop.Owner = hostHwnd;

            bool? result = dialog.ShowDialog();

            // Only a true result counts as confirmation. For example, false from the cancel
            // command gives Cancel, and null (closed without a DialogResult) also gives Cancel.
            if (result.HasValue) {
                if (!result.Value) {
                    return MessageBoxResult.Cancel;
                }
                return MessageBoxResult.OK;
            } else {
                return MessageBoxResult.Cancel;
            }
        }



        /// <summary>
        /// Produces "&lt;hotkey&gt; is currently assigned to &lt;old&gt;. Would you like to
        /// reassign it to &lt;new&gt;?", with the three values emphasized. Callers trim trailing
        /// periods from the descriptions, because this wording supplies its own punctuation.
        /// </summary>
        static public MessageBoxResult ShowSwapHotkeyBindingDialog(
            IntPtr hostHwnd,
            string hotkey,
            string oldDescription,
            string newDescription) {

            TextBlock content = ConfirmationDialog.GenerateTextBlock();

            //Hotkey is assigned to
            content.Inlines.Add(CreateEmphasizedRun(hotkey));
            content.Inlines.Add(CreateRun(" is currently assigned to "));
            content.Inlines.Add(CreateEmphasizedRun(oldDescription));
            content.Inlines.Add(CreateRun(". Would you like to reassign it to "));
            content.Inlines.Add(CreateEmphasizedRun(newDescription));
            content.Inlines.Add(CreateRun("?"));

            return Show(hostHwnd, content);
        }

        /// <summary>
        /// Produces "Change hotkey for &lt;description&gt; from &lt;old&gt; to &lt;new&gt;?", with
        /// the description and both hotkeys emphasized.
        /// </summary>
        static public MessageBoxResult ShowRebindHotkeyDialog(
            IntPtr hostHwnd,
            string description,
            string oldHotkey,
            string newHotkey) {

            TextBlock content = ConfirmationDialog.GenerateTextBlock();

            //Change hotkey for _ from _ to _?
            content.Inlines.Add(CreateRun("Change hotkey for "));
            content.Inlines.Add(CreateEmphasizedRun(description));
            content.Inlines.Add(CreateRun(" from "));
            content.Inlines.Add(CreateEmphasizedRun(oldHotkey));
            content.Inlines.Add(CreateRun(" to "));
            content.Inlines.Add(CreateEmphasizedRun(newHotkey));
            content.Inlines.Add(CreateRun("?"));

            return Show(hostHwnd, content);

        }

        /// <summary>
        /// Produces "Remove hotkey &lt;hotkey&gt; for &lt;description&gt;?". Nothing is trimmed
        /// here, so a description ending in a period shows as ".?".
        /// </summary>
        static public MessageBoxResult ShowRemoveBindingDialog(
            IntPtr hostHwnd, 
            string hotkey,
            string description) {

            TextBlock content = ConfirmationDialog.GenerateTextBlock();

            //Remove hotkey _ for _?
            content.Inlines.Add(CreateRun("Remove hotkey "));
            content.Inlines.Add(CreateEmphasizedRun(hotkey));
            content.Inlines.Add(CreateRun(" for "));
            content.Inlines.Add(CreateEmphasizedRun(description));
            content.Inlines.Add(CreateRun("?"));

            return Show(hostHwnd, content);
        }

        /// <summary>
        /// The only prompt with no caller values, so it uses a single plain run with no emphasis.
        /// </summary>
        static public MessageBoxResult ShowResetHotkeyBindingsDialog(IntPtr hostHwnd) {
            TextBlock content = ConfirmationDialog.GenerateTextBlock();

            //Are you sure you want to reset all hotkeys back to their default actions?
            content.Inlines.Add(CreateRun("Are you sure you want to reset all hotkeys back to their default actions?"));

            return Show(hostHwnd, content);
        }


    }
}
