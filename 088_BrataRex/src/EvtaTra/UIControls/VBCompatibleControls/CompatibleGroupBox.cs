/*
 * A WPF GroupBox whose only content is a vertical StackPanel. The ContentProperty attribute sends
 * child elements declared in XAML into that panel's Children. It adds VB-style Caption, Enabled
 * and Visible properties, mapped onto Header, IsEnabled and Visibility.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Markup;

    /// <summary>
    /// A group box that holds the controls its view lists in it (one or several), stacked in order.
    /// </summary>
    [ContentProperty(nameof(Children))]
    public class CompatibleGroupBox : GroupBox
    {
        private readonly StackPanel _panel = new StackPanel();

        public CompatibleGroupBox()
        {
            Content = _panel;
            // With local tab navigation, tab indexes inside the box are resolved among its own
            // children before focus moves on to the rest of the window.
            KeyboardNavigation.SetTabNavigation(this, KeyboardNavigationMode.Local);
        }

        public UIElementCollection Children => _panel.Children;

        public string Caption
        {
            get { return UIExtensions.SafeToString(this.Header); }
            set { this.Header = value; }
        }

        public bool Enabled
        {
            get { return this.IsEnabled; }
            set { this.IsEnabled = value; }
        }

        public int HelpContextId { get; set; }

        public bool Visible
        {
            get { return this.Visibility == Visibility.Visible; }
            // Hidden keeps the layout space of the box reserved, whereas Collapsed, used by the
            // label and tab item, gives that space up.
            set { this.Visibility = value ? Visibility.Visible : Visibility.Hidden; }
        }
    }
}
