/*
 * Code-behind for a user control with two bool dependency properties, AreDatesAndHeadersEnabled
 * and IsOrientationEnabled, which the constructor switches on. The horizontal and vertical radio
 * buttons bind their IsChecked to Options.HorizontalLayout and Options.VerticalLayout on the
 * DataContext. These bindings exist only while RadioHorizontal is visible and are removed when it
 * is hidden.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for FormulaOptionsControl.xaml
    /// </summary>
    public partial class FormulaOptionsControl : UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// Registered without metadata, so the default value is false until the constructor sets
        /// it.
        /// </summary>
        public static readonly DependencyProperty AreDatesAndHeadersEnabledProperty = DependencyProperty.Register(
            "AreDatesAndHeadersEnabled", typeof (bool), typeof (FormulaOptionsControl));

        public bool AreDatesAndHeadersEnabled
        {
            get { return (bool) GetValue(AreDatesAndHeadersEnabledProperty); }
            set { SetValue(AreDatesAndHeadersEnabledProperty, value); }
        }

        public static readonly DependencyProperty IsOrientationEnabledProperty = DependencyProperty.Register(
            "IsOrientationEnabled", typeof (bool), typeof (FormulaOptionsControl));

        public bool IsOrientationEnabled
        {
            get { return (bool) GetValue(IsOrientationEnabledProperty); }
            set { SetValue(IsOrientationEnabledProperty, value); }
        }
        #endregion

        public FormulaOptionsControl()
        {
            InitializeComponent();

            // Sets local values of true, overriding the registered false defaults.
            AreDatesAndHeadersEnabled = true;
            IsOrientationEnabled = true;
        }

        private void RadioHorizontal_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // For IsVisibleChanged, NewValue is always a boxed bool.
                if ((bool) e.NewValue)
                {
                    // The string-path overload binds relative to each radio button's DataContext.
                    RadioHorizontal.SetBinding(RadioButton.IsCheckedProperty, "Options.HorizontalLayout");
                    RadioVertical.SetBinding(RadioButton.IsCheckedProperty, "Options.VerticalLayout");
                }
                else
                {
                    // ClearBinding also clears the local value. While the radios are hidden, they
                    // neither read nor write the layout flags.
                    BindingOperations.ClearBinding(RadioHorizontal, RadioButton.IsCheckedProperty);
                    BindingOperations.ClearBinding(RadioVertical, RadioButton.IsCheckedProperty);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
