/*
 * A Button whose Name follows the bindable BoundName property, so XAML bindings can set the
 * element name; the change callback copies each new value into Name.
 */
using System.Windows;
using System.Windows.Controls;

namespace BrataRex
{
    public class DynamicNamedButton : Button
    {
        public static readonly DependencyProperty BoundNameProperty = DependencyProperty.Register
            ("BoundName",
            typeof(string),
            typeof(DynamicNamedButton),
            new PropertyMetadata(null, OnBoundNamePropertyChanged));

        /// <summary>
        /// Runs on each BoundName change; the type check skips objects that are not
        /// DynamicNamedButton.
        /// </summary>
        private static void OnBoundNamePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is DynamicNamedButton button)
            {
                var newValue = (string)e.NewValue;
                button.Name = newValue;
            }
        }

        public string BoundName
        {
            get { return (string)GetValue(BoundNameProperty); }
            set { SetValue(BoundNameProperty, value); }
        }
    }
}
