/*
 * A WPF TextBox with VB-style names for its text, selection, tooltip, enabled state, visibility
 * and background. BackColor converts between an int color and a SolidColorBrush through the
 * TypeExtensions helpers. DMRole is a plain stored value.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using EvtaTra.Utilities.ExtensionMethods;

    public class CompatibleTextBox : TextBox
    {
        /// <summary>
        /// The control's part in its form, as the window's XAML names it: Caption, Value or Action.
        /// </summary>
        public string DMRole { get; set; }

        public CompatibleTextBox()
        {
        }

        public string Value
        {
            get { return Text; }
            set { Text = value; }
        }

        public int SelStart
        {
            get { return SelectionStart; }
            set { SelectionStart = value; }
        }

        public int SelLength
        {
            get { return SelectionLength; }
            set { SelectionLength = value; }
        }

        public string ControlTipText
        {
            get { return UIExtensions.SafeToString(this.ToolTip); }
            set { this.ToolTip = value; }
        }

        public bool Enabled
        {
            get { return this.IsEnabled; }
            set { this.IsEnabled = value; }
        }

        public bool Visible
        {
            get { return this.Visibility == Visibility.Visible; }
            // Hidden keeps the layout space of the box reserved while it isn't shown.
            set { this.Visibility = value ? Visibility.Visible : Visibility.Hidden; }
        }

        public int BackColor
        {
            get
            {
                // A missing background, or one that isn't a SolidColorBrush, reads as 0.
                SolidColorBrush brush = this.Background as SolidColorBrush;
                if (brush == null)
                {
                    return 0;
                }

                return TypeExtensions.ToVbColor(brush);
            }
            set
            {
                this.Background = TypeExtensions.ToSolidColorBrush(value);
            }
        }

        public void SetFocus()
        {
            this.Focus();
        }
    }
}
