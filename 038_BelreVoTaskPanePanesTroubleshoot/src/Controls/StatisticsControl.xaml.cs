/*
 * Code-behind for the statistics list. Every button casts DataContext to StatisticsViewModel and
 * returns quietly when that fails. Besides clearing and running checked entries, it can run all
 * entries through the view model whatever their check state. Constructor failures are logged
 * rather than rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for StatisticsControl.xaml
    /// </summary>
    public partial class StatisticsControl : UserControl
    {
        public StatisticsControl()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void ClearChecked_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is StatisticsViewModel viewModel))
                return;

            viewModel.ClearChecked();
            // The refresh makes the cleared checks visible, because the view model call alone may
            // not update the displayed items.
            StatisticsList.Items.Refresh();
        }

        private void RunSelected_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is StatisticsViewModel viewModel))
                return;

            viewModel.RunSelected();
        }

        private void RunAll_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is StatisticsViewModel viewModel))
                return;

            viewModel.RunAll();
        }
    }
}
