/*
 * A WPF RadioButton with VB-style property names. A single bubbling CheckedStatusChanged event is
 * raised after both Checked and Unchecked, so one handler sees every change of state.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows;
    using System.Windows.Controls;

    public class CompatibleRadioButton : RadioButton
    {
        public static readonly RoutedEvent CheckedStatusChangedEvent = EventManager.RegisterRoutedEvent("CheckedStatusChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(CompatibleRadioButton));

        public CompatibleRadioButton()
        {
        }

        public event RoutedEventHandler CheckedStatusChanged
        {
            add { this.AddHandler(CheckedStatusChangedEvent, value); }
            remove { this.RemoveHandler(CheckedStatusChangedEvent, value); }
        }

        public string Caption
        {
            get { return UIExtensions.SafeToString(this.Content); }
            set { this.Content = value; }
        }

        public string ControlTipText
        {
            get { return UIExtensions.SafeToString(this.ToolTip); }
            set { this.ToolTip = value; }
        }

        public string Accelerator { get; set; }

        public bool Enabled
        {
            get { return this.IsEnabled; }
            set { this.IsEnabled = value; }
        }

        public bool Value
        {
            // An indeterminate IsChecked, which is null, reads as false.
            get { return this.IsChecked == true; }
            set { this.IsChecked = value; }
        }

        protected override void OnChecked(RoutedEventArgs e)
        {
            base.OnChecked(e);
            // Raised after the base call has raised the standard Checked event, with this button
            // as source.
            this.RaiseEvent(new RoutedEventArgs(CheckedStatusChangedEvent, this));
        }

        protected override void OnUnchecked(RoutedEventArgs e)
        {
            base.OnUnchecked(e);
            // When checking one button in a group unchecks another, both buttons raise
            // CheckedStatusChanged.
            this.RaiseEvent(new RoutedEventArgs(CheckedStatusChangedEvent, this));
        }
    }
}
