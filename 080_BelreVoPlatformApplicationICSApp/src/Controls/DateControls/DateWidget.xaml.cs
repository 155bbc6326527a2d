/*
 * Lets the owner choose when edits typed into the DateBox combo box's Text are pushed back to
 * their binding source. Changing DateComboBoxTextBindingUpdateSourceTrigger replaces the existing
 * Text binding with a copy that carries the new trigger.
 */
namespace BelreVo.Platform.Application.ICS.Application.Controls.DateControls
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using UiExtensions;

    /// <summary>
    /// Interaction logic for DateWidget.xaml
    /// </summary>
    public partial class DateWidget : UserControl
    {
        /// <summary>
        /// The callback runs only when the value actually changes. So it does not run on an
        /// assignment that leaves the value unchanged, such as setting Default on a fresh control.
        /// </summary>
        public static readonly DependencyProperty DateComboBoxTextBindingUpdateSourceTriggerProperty = DependencyProperty.Register(nameof(DateComboBoxTextBindingUpdateSourceTrigger),
                                                    typeof(UpdateSourceTrigger),
                                                    typeof(DateWidget), 
                                                    new FrameworkPropertyMetadata(UpdateSourceTrigger.Default, (d, e) => ((DateWidget)d).DateComboBoxTextBindingChanged(e)));

        public DateWidget()
        {
            InitializeComponent();
        }

        public UpdateSourceTrigger DateComboBoxTextBindingUpdateSourceTrigger
        {
            get { return (UpdateSourceTrigger)GetValue(DateComboBoxTextBindingUpdateSourceTriggerProperty); }
            set { SetValue(DateComboBoxTextBindingUpdateSourceTriggerProperty, value); }
        }

        /// <summary>
        /// If DateBox.Text has no binding when the value changes, nothing happens, and the trigger
        /// is not applied to a binding set later.
        /// </summary>
        private void DateComboBoxTextBindingChanged(DependencyPropertyChangedEventArgs e)
        {
            if (DateBox.GetBindingExpression(ComboBox.TextProperty) is BindingExpression textBindingExpression &&
                textBindingExpression.ParentBinding != null)
            {
                // WPF forbids changing a Binding that is already in use. So a new Binding is built
                // from the current one, and only its trigger is altered.
                Binding newTextBinding = textBindingExpression.ParentBinding.DeepClone();

                newTextBinding.UpdateSourceTrigger = (UpdateSourceTrigger)e.NewValue;

                // Setting the new binding replaces the old expression on DateBox.Text.
                DateBox.SetBinding(ComboBox.TextProperty, newTextBinding);
            }
        }
    }
}
