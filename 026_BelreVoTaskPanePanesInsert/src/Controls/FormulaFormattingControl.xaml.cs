/*
 * Code-behind for a formatting control: pressing Return in a bound text box writes its text to the
 * binding source at once, without waiting for the binding's own update trigger.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// The Formula FormattingControl code-behind.
    /// </summary>
    public partial class FormulaFormattingControl : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FormulaFormattingControl"/> class.
        /// </summary>
        public FormulaFormattingControl()
        {
            this.InitializeComponent();
        }
        private void TextBox_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            // Other keys are ignored, so typing still updates the source only as the binding
            // itself allows.
            if (e.Key == Key.Return)
            {
                if (sender is TextBox tb)
                {
                    var binding = tb.GetBindingExpression(TextBox.TextProperty);
                    // GetBindingExpression returns null when Text is not bound, so unbound boxes
                    // are skipped.
                    binding?.UpdateSource();
                }
            }
        }

    }
}
