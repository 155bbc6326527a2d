/*
 * A WPF Label with VB-style property names mapped onto Content, ToolTip, IsEnabled, Background and
 * Visibility. DMRole and Accelerator are plain stored values.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    public class CompatibleLabel : Label
    {
        /// <summary>
        /// The control's part in its form, as the window's XAML names it: Caption, Value or Action.
        /// </summary>
        public string DMRole { get; set; }

        public CompatibleLabel()
        {
        }

        public string Caption
        {
            get { return UIExtensions.SafeToString(this.Content); }
            set { this.Content = value; }
        }

        public string Accelerator { get; set; }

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

        public SolidColorBrush BackColor
        {
            // Returns null when the background is any brush other than a SolidColorBrush.
            get { return this.Background as SolidColorBrush; }
            set { this.Background = value; }
        }

        public bool Visible
        {
            get { return this.Visibility == Visibility.Visible; }
            // Collapsed removes the label from layout altogether; the group box, image and text
            // box use Hidden, which keeps the space.
            set { this.Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }
    }
}
