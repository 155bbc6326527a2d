/*
 * Code-behind for the iteration test. The combo lists the iterator types and the count box is kept
 * to digits. Running needs both a combo selection and an IteratorViewModel as DataContext.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for IteratorControl.xaml
    /// </summary>
    public partial class IteratorControl : UserControl
    {
        public IteratorControl()
        {

            InitializeComponent();
            // This fills the combo only when DataContext is already an IteratorViewModel at
            // construction; a DataContext set later never reaches this line.
            if (DataContext is IteratorViewModel vm)
            {
                IteratorEventCombo.ItemsSource = vm.AllIteratorTypes;
            }

        }

        private void Button_RunSelected(object sender, RoutedEventArgs e)
        {
            if (IteratorEventCombo.SelectedItem == null) return;
            if (DataContext is IteratorViewModel vm) vm.RunSelected();
        }

        private void IterationNumber_TextChanged(object sender, TextChangedEventArgs e)
        {   // Prevent letters from being entered, only numbers
            string text = ((TextBox)sender).Text;

            // Text that parses as an int, including a signed value such as -5, is left as it is.
            // Otherwise every non-digit is dropped, so 12a3 becomes 123.
            if (!int.TryParse(text, out var _))
            {
                var newText = new StringBuilder();
                foreach (var letter in text)
                {
                    if ("1234567890".Contains(letter.ToString()))
                        newText.Append(letter);
                }
                ((TextBox)sender).Text = newText.ToString();
            }
        }

    }
}
