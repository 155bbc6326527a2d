using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert.Controls {
    /// <summary>
    /// Interaction logic for FunctionArgumentControl.xaml
    /// </summary>
    public partial class FunctionArgumentControl : UserControl {
        public FunctionArgumentControl() {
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
            // Pushes the typed text to the view model on Enter rather than waiting for the
            // binding's normal trigger; with no text box or binding this does nothing.
            ValueText?.GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
        }

        private void RemovePlaceholder() {
            var arg = this.DataContext as ArgumentInstanceViewModel;
            // The placeholder is cleared once, on the first click or focus; later calls see
            // IsPlaceholder false and leave the typed value alone.
            if (arg?.IsPlaceholder == true) {
                arg.IsPlaceholder = false;
                arg.CurrentValue = ""; // leave the "" as that is what we use to flag as the argument still being in the formula
            }
        }

        private void ValueText_MouseDown(object sender, MouseButtonEventArgs e) {
            RemovePlaceholder();
        }

        private void TextBox_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e) {
            RemovePlaceholder();
        }
    }
}
