/*
 * Runs an accordion of five expanders stacked in grid rows, where only one stays open and takes
 * the spare height. Each Expanded handler closes the other four and gives its own row a star
 * height, so that row fills the leftover space. Each Collapsed handler sets its row back to Auto,
 * so a closed expander takes only the height of its header.
 */
using System.Windows;
using System.Windows.Controls;

namespace ResourceDictionaries.DemoFiles
{
    /// <summary>
    /// Interaction logic for Expanders.xaml
    /// </summary>
    public partial class Expanders : UserControl
    {
        public Expanders()
        {
            // InitializeComponent has to run first, because it assigns the exp and row fields that
            // the next line and the handlers use.
            this.InitializeComponent();
            // Opening the first expander here makes it the one open panel when the control first
            // shows.
            exp1.IsExpanded = true;
        }

        private void exp1_Expanded(object sender, RoutedEventArgs e)
        {
            // Closing the others keeps at most one panel open.
            this.exp2.IsExpanded = false;
            this.exp3.IsExpanded = false;
            this.exp4.IsExpanded = false;
            this.exp5.IsExpanded = false;

            // A one-star height makes this row take all the height the Auto rows leave over.
            this.row1.Height = new GridLength(1, GridUnitType.Star);
        }

        private void exp2_Expanded(object sender, RoutedEventArgs e)
        {
            this.exp1.IsExpanded = false;
            this.exp3.IsExpanded = false;
            this.exp4.IsExpanded = false;
            this.exp5.IsExpanded = false;

            this.row2.Height = new GridLength(1, GridUnitType.Star);
        }

        private void exp3_Expanded(object sender, RoutedEventArgs e)
        {
            this.exp2.IsExpanded = false;
            this.exp1.IsExpanded = false;
            this.exp4.IsExpanded = false;
            this.exp5.IsExpanded = false;

            this.row3.Height = new GridLength(1, GridUnitType.Star);
        }

        private void exp4_Expanded(object sender, RoutedEventArgs e)
        {
            this.exp2.IsExpanded = false;
            this.exp3.IsExpanded = false;
            this.exp1.IsExpanded = false;
            this.exp5.IsExpanded = false;

            this.row4.Height = new GridLength(1, GridUnitType.Star);
        }

        private void exp5_Expanded(object sender, RoutedEventArgs e)
        {
            this.exp2.IsExpanded = false;
            this.exp3.IsExpanded = false;
            this.exp4.IsExpanded = false;
            this.exp1.IsExpanded = false;

            this.row5.Height = new GridLength(1, GridUnitType.Star);
        }

        private void exp1_Collapsed(object sender, RoutedEventArgs e)
        {
            // With Auto the first argument is ignored, and the row shrinks to fit the collapsed
            // header.
            this.row1.Height = new GridLength(1, GridUnitType.Auto);
        }

        private void exp2_Collapsed(object sender, RoutedEventArgs e)
        {
            this.row2.Height = new GridLength(1, GridUnitType.Auto);
        }

        private void exp3_Collapsed(object sender, RoutedEventArgs e)
        {
            this.row3.Height = new GridLength(1, GridUnitType.Auto);
        }

        private void exp4_Collapsed(object sender, RoutedEventArgs e)
        {
            this.row4.Height = new GridLength(1, GridUnitType.Auto);
        }

        private void exp5_Collapsed(object sender, RoutedEventArgs e)
        {
            this.row5.Height = new GridLength(1, GridUnitType.Auto);
        }
    }
}
