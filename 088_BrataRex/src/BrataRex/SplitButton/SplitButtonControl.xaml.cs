using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace BrataRex.SplitButton
{
    /// <summary>
    /// Interaction logic for SplitButtonControl.xaml
    /// </summary>
    public partial class SplitButtonControl
    {
        /// <summary>
        /// Registered, but the CLR property below does not use it; it reads and writes the inner
        /// button's ViewModel instead.
        /// </summary>
        public static readonly DependencyProperty SplitButtonViewModelProperty = DependencyProperty.Register(
            "SplitButtonViewModel",
            typeof(SplitButtonViewModel),
            typeof(SplitButtonControl),
            new PropertyMetadata(null));

        public SplitButtonControl()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Forwards straight to the inner button, so the value is stored there, not on this
        /// control.
        /// </summary>
        public SplitButtonViewModel SplitButtonViewModel
        {
            get => this.QAbtnBrowse.ViewModel;
            set => this.QAbtnBrowse.ViewModel = value;
        }

        #region Public members

        public static readonly DependencyProperty EnabledProperty = DependencyProperty.Register(
            "Enabled",
            typeof(bool),
            typeof(SplitButtonControl),
            new PropertyMetadata(false));

        /// <summary>
        /// Sets both this control and the inner button, so the button is disabled even if it were
        /// hosted elsewhere.
        /// </summary>
        public bool Enabled
        {
            get => this.IsEnabled;
            set
            {
                this.QAbtnBrowse.IsEnabled = value;
                this.IsEnabled = value;
            }
        }

        /// <summary>
        /// When this button is clicked the result of clicking this button will
        /// be used to fill this target. Target must have either a
        /// Value property or a Text property. Do not use a convertor for binding
        /// to the target. You should implement the INotifyPropertyChanged property
        /// and notify on the Target or Text property.
        /// </summary>
        public UIElement Target
        {
            get => this.QAbtnBrowse.Target;
            set => this.QAbtnBrowse.Target = value;
        }

        #endregion // Public members
    }
}
