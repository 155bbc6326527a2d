/*
 * Code-behind for the list of checkable optimizations. Each button casts DataContext to
 * OptimizerViewModel and does nothing when that fails. Clearing is followed by a list refresh, and
 * running is left wholly to the view model.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// Interaction logic for OptimizerControl.xaml
    /// </summary>
    public partial class OptimizerControl : UserControl
    {
        public OptimizerControl()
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
            if (!(DataContext is OptimizerViewModel viewModel))
                return;

            viewModel.ClearChecked();
            // Rebuilds the item views so the cleared check states appear, because the view model
            // call alone may not redraw them.
            OptimizationList.Items.Refresh();
        }

        private void RunSelected_Click(object sender, RoutedEventArgs e)
        {
            if (!(DataContext is OptimizerViewModel viewModel))
                return;

            viewModel.RunSelected();
        }
    }
}
