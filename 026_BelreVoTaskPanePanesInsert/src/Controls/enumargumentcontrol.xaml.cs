/*
 * Code-behind for a WPF control whose combo box edits an argument value. Enter pushes the combo's
 * text to its binding source. A bare F4 press pushes the text and then asks the
 * ArgumentInstanceViewModel in DataContext to toggle anchoring. Exceptions in both key handlers
 * are logged with TPLogError rather than propagated.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls {
    /// <summary>
    /// Interaction logic for EnumArgumentControl.xaml
    /// </summary>
    public partial class EnumArgumentControl : UserControl {
        public EnumArgumentControl() {
            InitializeComponent();
        }

        private void ValueCombo_KeyDown(object sender, KeyEventArgs e) {
            // Update on enter key press
            try {
                if (e.Key == Key.Return) {
                    UpdateSource();
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }

        private void UpdateSource() {
            // Writes the combo's current Text into the bound source property now, instead of
            // waiting for the binding's own update trigger.
            ValueCombo?.GetBindingExpression(ComboBox.TextProperty).UpdateSource();
        }

        private void UserControl_PreviewKeyDown(object sender, KeyEventArgs e) {
            try {
                // Alt+F4 doesn't work to toggle anchoring, so use F4 instead
                if (e.Key == Key.F4 && ((e.KeyboardDevice.Modifiers & ModifierKeys.Alt) == 0) && ((e.KeyboardDevice.Modifiers & ModifierKeys.Control) == 0) && ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == 0)) {
                    // The text is pushed first so the view model holds the typed value before
                    // anchoring toggles.
                    UpdateSource();
                    (this.DataContext as ArgumentInstanceViewModel)?.ToggleAnchoring();
                    // Marking the key handled stops F4 from reaching the focused combo.
                    e.Handled = true;
                }
            } catch (Exception exception) {
                exception.TPLogError();
            }
        }
    }
}
