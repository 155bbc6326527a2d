/*
 * A user control that wraps an inner split button named QAbtnBrowse and exposes properties for a
 * primary button and a drop-down button. SplitButtonViewModel and Target forward straight to
 * QAbtnBrowse, while Enabled sets both the inner button's IsEnabled and this control's. The
 * remaining members are plain dependency properties whose CLR wrappers only get and set the stored
 * value.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BrataRex.SplitButton
{
    /// <summary>
    /// Interaction logic for SplitButtonControl.xaml
    /// </summary>
    public partial class SplitButtonControl
    {
        /// <summary>
        /// The SplitButtonViewModel property below neither reads nor writes this dependency
        /// property; it forwards to QAbtnBrowse.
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
        /// Gets and sets the ViewModel of the inner QAbtnBrowse button rather than
        /// SplitButtonViewModelProperty.
        /// </summary>
        public SplitButtonViewModel SplitButtonViewModel
        {
            get => this.QAbtnBrowse.ViewModel;
            set => this.QAbtnBrowse.ViewModel = value;
        }

        #region Public members

        /// <summary>
        /// Registered with a default of false; the Enabled property below reads and writes
        /// IsEnabled instead of this dependency property.
        /// </summary>
        public static readonly DependencyProperty EnabledProperty = DependencyProperty.Register(
            "Enabled",
            typeof(bool),
            typeof(SplitButtonControl),
            new PropertyMetadata(false));

        /// <summary>
        /// The getter returns this control's IsEnabled; the setter writes the inner button first
        /// and then this control, so both end in the same state.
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

        #region Primary and drop-down buttons

        /// <summary>
        /// Registered without metadata, so the value is false until it is set or bound.
        /// </summary>
        public static readonly DependencyProperty PrimaryButtonEnabledProperty = DependencyProperty.Register(
            "PrimaryButtonEnabled",
            typeof(bool),
            typeof(SplitButtonControl));

        public bool PrimaryButtonEnabled
        {
            get => (bool)this.GetValue(PrimaryButtonEnabledProperty);
            set => this.SetValue(PrimaryButtonEnabledProperty, value);
        }

        /// <summary>
        /// The image is held as a string and defaults to null.
        /// </summary>
        public static readonly DependencyProperty PrimaryButtonImageProperty = DependencyProperty.Register(
            "PrimaryButtonImage",
            typeof(string),
            typeof(SplitButtonControl));

        public string PrimaryButtonImage
        {
            get => (string)this.GetValue(PrimaryButtonImageProperty);
            set => this.SetValue(PrimaryButtonImageProperty, value);
        }

        /// <summary>
        /// Stores the command for the primary button, null until set; nothing in this class
        /// executes it.
        /// </summary>
        public static readonly DependencyProperty PrimaryButtonActionProperty = DependencyProperty.Register(
            "PrimaryButtonAction",
            typeof(ICommand),
            typeof(SplitButtonControl));

        public ICommand PrimaryButtonAction
        {
            get => (ICommand)this.GetValue(PrimaryButtonActionProperty);
            set => this.SetValue(PrimaryButtonActionProperty, value);
        }

        /// <summary>
        /// With no metadata the default is 0.0, which is not a usable font size until a value is
        /// set or bound.
        /// </summary>
        public static readonly DependencyProperty PrimaryButtonFontSizeProperty = DependencyProperty.Register(
            "PrimaryButtonFontSize",
            typeof(double),
            typeof(SplitButtonControl));

        public double PrimaryButtonFontSize
        {
            get => (double)this.GetValue(PrimaryButtonFontSizeProperty);
            set => this.SetValue(PrimaryButtonFontSizeProperty, value);
        }

        /// <summary>
        /// Defaults to false until set or bound.
        /// </summary>
        public static readonly DependencyProperty IsDropDownButtonToolTipEnabledProperty = DependencyProperty.Register(
            "IsDropDownButtonToolTipEnabled",
            typeof(bool),
            typeof(SplitButtonControl));

        public bool IsDropDownButtonToolTipEnabled
        {
            get => (bool)this.GetValue(IsDropDownButtonToolTipEnabledProperty);
            set => this.SetValue(IsDropDownButtonToolTipEnabledProperty, value);
        }

        /// <summary>
        /// Defaults to null until set or bound.
        /// </summary>
        public static readonly DependencyProperty DropDownButtonToolTipTextProperty = DependencyProperty.Register(
            "DropDownButtonToolTipText",
            typeof(string),
            typeof(SplitButtonControl));

        public string DropDownButtonToolTipText
        {
            get => (string)this.GetValue(DropDownButtonToolTipTextProperty);
            set => this.SetValue(DropDownButtonToolTipTextProperty, value);
        }

        /// <summary>
        /// The image is held as a string and defaults to null, like PrimaryButtonImage.
        /// </summary>
        public static readonly DependencyProperty DropDownButtonImageProperty = DependencyProperty.Register(
            "DropDownButtonImage",
            typeof(string),
            typeof(SplitButtonControl));

        public string DropDownButtonImage
        {
            get => (string)this.GetValue(DropDownButtonImageProperty);
            set => this.SetValue(DropDownButtonImageProperty, value);
        }

        /// <summary>
        /// Stores the command for the drop-down button, null until set; nothing in this class
        /// executes it.
        /// </summary>
        public static readonly DependencyProperty DropDownButtonActionProperty = DependencyProperty.Register(
            "DropDownButtonAction",
            typeof(ICommand),
            typeof(SplitButtonControl));

        public ICommand DropDownButtonAction
        {
            get => (ICommand)this.GetValue(DropDownButtonActionProperty);
            set => this.SetValue(DropDownButtonActionProperty, value);
        }

        /// <summary>
        /// With no metadata the default is 0.0, just as for PrimaryButtonFontSize.
        /// </summary>
        public static readonly DependencyProperty DropDownButtonFontSizeProperty = DependencyProperty.Register(
            "DropDownButtonFontSize",
            typeof(double),
            typeof(SplitButtonControl));

        public double DropDownButtonFontSize
        {
            get => (double)this.GetValue(DropDownButtonFontSizeProperty);
            set => this.SetValue(DropDownButtonFontSizeProperty, value);
        }

        /// <summary>
        /// With no metadata the default is Visibility.Visible, the enum's zero value.
        /// </summary>
        public static readonly DependencyProperty DropDownButtonVisibilityProperty = DependencyProperty.Register(
            "DropDownButtonVisibility",
            typeof(Visibility),
            typeof(SplitButtonControl));

        public Visibility DropDownButtonVisibility
        {
            get => (Visibility)this.GetValue(DropDownButtonVisibilityProperty);
            set => this.SetValue(DropDownButtonVisibilityProperty, value);
        }

        #endregion // Primary and drop-down buttons
    }
}
