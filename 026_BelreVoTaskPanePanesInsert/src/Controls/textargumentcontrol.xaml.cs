/*
 * Code-behind for a WPF control with a bound text box. When Enter is pressed, the box's text is
 * copied to its binding source at once, and any exception is logged with TPLogError instead of
 * escaping the handler.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.Controls {
    /// <summary>
    /// Interaction logic for TextArgumentControl.xaml
    /// </summary>
    public partial class TextArgumentControl : UserControl {
        public TextArgumentControl() {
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
            // Pushes ValueText's Text to the bound view model property immediately.
            ValueText?.GetBindingExpression(TextBox.TextProperty).UpdateSource();
        }
    }
}
