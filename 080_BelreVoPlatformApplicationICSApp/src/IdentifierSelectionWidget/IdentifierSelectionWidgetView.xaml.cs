/*
 * Connects the inner IdWidget to a bindable command: each IdentifiersChanged event from the widget
 * is forwarded as an execution of IdentifiersChangedCommand. Nothing happens when no command is
 * bound or when it refuses to execute. The command always receives null, so a bound view model has
 * to read the changed identifiers from its own state, not from the parameter.
 */
namespace BelreVo.Platform.Application.ICS.Application.IdentifierSelectionWidget
{
    using Core;
    using System.Windows;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for IdentifierSelectionWidgetView.xaml
    /// </summary>
    public partial class IdentifierSelectionWidgetView
    {
        public static readonly DependencyProperty IdentifiersChangedCommandProperty = DependencyProperty.Register(
            "IdentifiersChangedCommand", typeof(ICommand), typeof(IdentifierSelectionWidgetView)
        );

        public ICommand IdentifiersChangedCommand
        {
            get
            {
                return (ICommand)this.GetValue(IdentifiersChangedCommandProperty);
            }
            set
            {
                this.SetValue(IdentifiersChangedCommandProperty, value);
            }
        }

        public IdentifierSelectionWidgetView()
        {
            this.InitializeComponent();
            // Subscribing after InitializeComponent is needed because IdWidget only exists once
            // the XAML has loaded.
            this.IdWidget.IdentifiersChanged += this.OnIdWidgetOnIdentifiersChanged;
        }

        private void OnIdWidgetOnIdentifiersChanged(object sender, Controls.IdentifiersChangedEventArgs identifiersChangedEventArgs)
        {
            if (this.IdentifiersChangedCommand == null)
            {
                return;
            }

            // The event arguments are discarded, and the command is both tested and run with a
            // null parameter.
            if (this.IdentifiersChangedCommand.CanExecute(null))
            {
                this.IdentifiersChangedCommand.Execute(null);
            }
        }
    }
}
