/*
 * A combo box with a hint text, an Enter command and an ExposedIsFocused flag that lets a binding
 * move focus into it. Setting the flag to true focuses the box if it is not focused already, and
 * losing keyboard focus sets the flag to false. HintText and EnterToExecuteCommand are only stored
 * for styles or bindings; the class does not read them.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class HintComboBox : ComboBox
    {
        public static readonly DependencyProperty HintTextProperty =
            DependencyProperty.Register("HintText", typeof(string), typeof(HintComboBox), new PropertyMetadata(default(string)));

        public static readonly DependencyProperty ExposedIsFocusedProperty =
            DependencyProperty.Register("ExposedIsFocused", typeof(bool), typeof(HintComboBox), new PropertyMetadata(default(bool)));

        public static readonly DependencyProperty EnterToExecuteCommandProperty =
            DependencyProperty.Register("EnterToExecuteCommand"
            , typeof(ICommand)
            , typeof(HintComboBox)
            , new PropertyMetadata(default(ICommand))
            );

        public ICommand EnterToExecuteCommand
        {
            get { return (ICommand)GetValue(EnterToExecuteCommandProperty); }
            set { SetValue(EnterToExecuteCommandProperty, value); }
        }

        public string HintText
        {
            get { return (string)GetValue(HintTextProperty); }
            set { SetValue(HintTextProperty, value); }
        }

        public bool ExposedIsFocused
        {
            get { return (bool)GetValue(ExposedIsFocusedProperty); }
            set { SetValue(ExposedIsFocusedProperty, value); }
        }

        #region Overrides

        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            // Gaining focus never sets the flag to true. The false written here replaces a OneWay
            // binding, so a view model that controls focus needs a TwoWay binding to set it to
            // true again.
            ExposedIsFocused = false;
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            if (e.Property == ExposedIsFocusedProperty)
            {
                OnExposedIsFocusedChanged();
            }
        }

        #endregion

        protected virtual void OnExposedIsFocusedChanged()
        {
            // Setting the flag to false never removes focus.
            if (ExposedIsFocused && !IsFocused)
            {
                Focus();
            }
        }
    }
}
