/*
 * Code-behind for a demo page where a checkbox click flips one expandable text box between
 * expanded and collapsed.
 */
using System.Windows.Controls;
using System.Windows;

namespace HDA.Demos
{
    public partial class ExpandableTextBoxDemo : Page
    {
        public ExpandableTextBoxDemo()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Inverts the current IsExpanded value on each click, whatever the checkbox's checked
        /// state is.
        /// </summary>
        private void CheckBox_Click(object sender, RoutedEventArgs e)
        {
            resizeTextBox3.IsExpanded = !resizeTextBox3.IsExpanded;
        }
    }
}
